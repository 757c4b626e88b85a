''' <summary>
''' Drives a five-entry setup menu form whose current page lives in the shared menus object. Keys
''' and the four soft-button picture boxes set menus.action, and menuactions matches the selected
''' entry's name to start the method list loop, the user list loop or another setup dialog. Both
''' list loops rebuild the shared alist on every pass, show it and act on the chosen string until
''' the list returns quit. menuactions snapshots the menu state before running anything and restores
''' and redraws it afterwards, unless the action was quit. A timer redraws the header bitmap and is
''' stopped while an action runs.
''' </summary>
Public Class MenuSetup

    ' ----- Initialise Variables ----------------------------------
    Dim presetmenuindex As Integer      ' Used by alist points to current main menu position when the alist is called
    ''' <summary>
    ''' One bitmap, 480 wide and headerheight tall, is allocated once and redrawn in place on every
    ''' header tick.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Key statistics are recorded against this form's ToString text and written out by stats.save
    ''' when the form closes.
    ''' </summary>
    Dim stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' When True, the next KeyUp only clears this flag and runs no button action.
    ''' </summary>
    Public buttonheld As Boolean

    ' ----- Populate the Screen -----------------------------------
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim tg As Graphics
        ' The layout helper needs a Graphics to measure with, so a temporary one is made from the
        ' form and disposed straight after.
        tg = Me.CreateGraphics
        layoutstdobjects(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo, tg)
        tg.Dispose()

        Me.BackColor = backgroundcolour

        presetmenuindex = 30

        ' Passing True clears the menu first, so the five entries are built on an empty menu.
        setuptext(True)

        ' Calling the tick handler directly paints the header at once instead of leaving it blank
        ' until the first timer interval.
        timerUpdateHeader_Tick(sender, e)

        timerUpdateHeader.Enabled = True

    End Sub

    Public Sub menuupdate()
        ' ----- Called whenever a menu has been drawn -----------------

    End Sub


    Public Sub menuactions()
        ' Holds a copy of the menu state taken before any sub-dialog runs, so this page's cursor
        ' and items can be put back afterwards.
        Dim temppreviousmenu As New classmenu

        Dim g As Graphics

        ' The header timer stays off for the whole action so it does not redraw while a modal
        ' dialog or list loop is open; it is started again only on the redraw path below.
        timerUpdateHeader.Enabled = False

        menus.backupto(temppreviousmenu)

        ' process menu options

        If (menus.item(menus.curpos).flags And structuremenuitem.flagsenum.grayed) = 0 Then
            ' Grayed entries are ignored, and only a selected action dispatches. The entry's
            ' display name is matched against the same lang.names strings that setuptext used to
            ' build it, so both places must change together.
            If (menus.action And classmenu.menuaction.selected) <> 0 Then


                Select Case (menus.item(menus.curpos).name)

                    Case lang.names(14) ' LIST METHODS
                        listMethods()

                    Case lang.names(167) ' LIST USERS
                        listUsers()

                    Case lang.names(17)
                        MenuSetupReading.ShowDialog()

                    Case lang.names(301)
                        MenuSetupRecording.ShowDialog()

                    Case lang.names(18)
                        MenuSetupSystem.ShowDialog()

                End Select

                ' With a user logged in, the action is cleared to none so that the redraw path
                ' below runs; otherwise the action is left as it is.
                If users.loggedin <> 0 Then
                    menus.action = classmenu.menuaction.none
                End If

            End If

        End If

        ' A dma action passes through untouched. Quit sets Cancel as the dialog result, which
        ' closes the form when it is shown modally.
        If (menus.action And classmenu.menuaction.dma) <> 0 Then
            ' don't do anything (timeout action)

        ElseIf (menus.action And classmenu.menuaction.quit) <> 0 Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End If

        ' Only an action exactly equal to quit skips this block. Any other value, including none
        ' after a selection, restores the snapshot, rebuilds the entries, repaints the header and
        ' menu, and restarts the timer.
        If menus.action <> classmenu.menuaction.quit Then

            menus.restorefrom(temppreviousmenu)

            setuptext()

            menuupdate()

            ' The header is refreshed here because the timer was off during the action.
            timerUpdateHeader_Tick(New Object, New System.EventArgs)

            g = Me.CreateGraphics

            menus.drawmenu(g)

            g.Dispose()

            timerUpdateHeader.Enabled = True

        End If

    End Sub


    ''' <summary>
    ''' Edits the method list through alist. Each pass rebuilds the list from methods and shows it,
    ''' or picks the add entry automatically when usemethods is 0. It then adds, creates, edits or
    ''' deletes one method, and curpos and topitem carry the list position between passes.
    ''' </summary>
    Function listMethods() As Boolean
        Dim itemno As Integer
        Dim curpos As Integer
        Dim topitem As Integer
        Dim totalitems As Integer
        Dim actionitemname As String
        Dim noitemsname As String
        Dim limitname As String
        Dim addname As String

        itemno = 0
        topitem = 0
        curpos = 0
        totalitems = 0
        actionitemname = ""

        ' The list has two fixed leading entries. Index 0 is one of the first two strings, chosen
        ' by method count, and index 1 is the add entry; methods follow from index 2.
        noitemsname = ChrW(1) & "i" & ChrW(2) & lang.values(35)
        limitname = ChrW(1) & "id" & ChrW(2) & lang.values(35)
        addname = ChrW(1) & "i" & ChrW(2) & lang.names(135)

        Do

            alist.curpos = curpos
            alist.topitem = topitem

            alist.title = lang.names(140)

            alist.items.Clear()
            ' With fewer than 200 methods the first entry is the one that creates a method. At 200
            ' or more it is swapped for limitname, and selecting that does nothing.
            If methods.items.Count < 200 Then
                alist.items.Add(noitemsname)
            Else
                alist.items.Add(limitname)
            End If
            alist.items.Add(addname)

            For Each method As classmethods.classmethod In methods.items
                alist.items.Add(method.name)
            Next

            ' When usemethods is 0 no list is shown. The add entry is selected automatically, so
            ' the settings dialog opens at once, and the loop ends afterwards unless usemethods
            ' has become nonzero.
            If methods.usemethods <> 0 Then
                frmOBDAREX_ListDialog.ShowDialog()
            Else
                alist.curpos = alist.items.IndexOf(addname)
                alist.action = classalist.actionresult.selected
            End If

            curpos = alist.curpos
            topitem = alist.topitem
            totalitems = alist.items.Count

            ' The chosen string, not its position, decides which branch below runs.
            actionitemname = alist.items(alist.curpos)

            If alist.action = classalist.actionresult.selected Then

                If actionitemname = addname Then
                    ' ADD
                    MenuSetupMethodSettings.ShowDialog()
                    methods.savesettingstodatabase()

                    If methods.usemethods = 0 Then
                        alist.action = classalist.actionresult.quit
                    End If
                Else
                    Dim accept As Boolean = True

                    ' ADD NEW METHOD
                    If actionitemname = noitemsname Then
                        ' A new method starts as a copy of the first method, so methods.items must
                        ' hold at least one item here.
                        Dim tempitem As New classmethods.classmethod
                        methods.copycontents(methods.items.Item(0), tempitem)

                        accept = requestProfileName(tempitem)
                        If accept Then
                            ' itemno is the count before adding, which is the new method's index
                            ' if add appends it; this is the index later passed to methods.edit.
                            itemno = methods.items.Count
                            syslog.add(classsyslog.types.settingschanged, "Method " & tempitem.name & " created.")
                            methods.add(tempitem)

                            methods.copycontents(tempitem, methodtoedit)

                            ' A newly created method is edited without a delete option.
                            MenuSetupMethodItem.allowdelete = False

                        End If


                    ElseIf actionitemname = limitname Then
                        accept = False

                        ' FIND WHICH ITEM WAS SELECTED TO SETUP
                    Else
                        ' Methods start right after the add entry. With add at list index 1, a
                        ' pick at list index 4 gives itemno 4 - 2 = 2, the third method.
                        itemno = alist.items.IndexOf(actionitemname) - (alist.items.IndexOf(addname) + 1)
                        methods.copycontents(methods.items.Item(itemno), methodtoedit)
                        ' Method 0 is never offered for deletion here, so the method copied as a
                        ' template for new ones stays in place.
                        MenuSetupMethodItem.allowdelete = (itemno > 0)

                    End If

                    If accept Then

                        ' deletemethod is cleared before the dialog opens, so a flag left over
                        ' from an earlier edit cannot delete this method.
                        MenuSetupMethodItem.deletemethod = False

                        ' EDIT
                        MenuSetupMethodItem.titletype = 1

                        MenuSetupMethodItem.deletemethod = False

                        MenuSetupMethodItem.ShowDialog()

                        If MenuSetupMethodItem.deletemethod = True Then
                            ' METHOD DELETED
                            syslog.add(classsyslog.types.settingschanged, "Method " & methodtoedit.name & " deleted. (" & methodtoedit.summary(True) & ")")
                            ' Deleting goes by name, and the cursor returns to the top because the
                            ' old position may no longer exist.
                            methods.remove(methodtoedit.name)
                            curpos = 0
                            topitem = 0
                        Else
                            ' METHOD EDIT APPLIED
                            methods.edit(methodtoedit, itemno)
                            syslog.add(classsyslog.types.settingschanged, "Method " & methodtoedit.name & " altered. (" & methodtoedit.summary(True) & ")")

                            ' For a new method, totalitems (the list size before it was added) is
                            ' its index in the next rebuilt list. With 3 methods the list had 5
                            ' entries, and the new method lands at index 5 of the 6-entry list.
                            If actionitemname = noitemsname Then
                                curpos = totalitems
                            End If
                        End If


                    End If

                End If
                ' Resetting to none keeps the loop going; quit ends it when methods are not in
                ' use.
                If methods.usemethods = 0 Then
                    alist.action = classalist.actionresult.quit
                Else
                    alist.action = classalist.actionresult.none
                End If
            End If

        Loop Until alist.action = classalist.actionresult.quit

    End Function

    ''' <summary>
    ''' Prompts for a method name, repeating while Enter is pressed on empty text, then checks the
    ''' name against every existing method name. Mode 0 rejects any match; other modes reject a
    ''' match only at an index different from ignoreitem, so an edited method may keep its own name.
    ''' On success the name is stored in tempitem; a clash shows a popup, and quit returns without
    ''' either.
    ''' </summary>
    Function requestProfileName(ByRef tempitem As classmethods.classmethod, Optional ByVal mode As Byte = 0, Optional ByVal ignoreitem As Byte = 0) As Byte
        Dim accept As Boolean

        accept = True

        ' mode: 0=add/copy, 1=edit

        If mode <> 0 Then
            ' EDIT
            alphain.title = lang.names(85)
        Else
            ' NEW
            alphain.title = lang.names(86)
        End If

        numin.title = alphain.title

        Do

            alphain.caption = lang.names(76)
            ' Names are limited to 15 characters, and case selection is turned off with lowercase
            ' on.
            alphain.maxtextlen = 15
            alphain.allowcase = False
            alphain.lcase = True
            If mode <> 0 Then
                alphain.text = tempitem.name
            Else
                alphain.text = ""
            End If

            alphain.showdialog()

        Loop While (alphain.action = classalphain.alphainaction.enter) And alphain.text = ""

        ' Quitting the entry dialog cancels without a popup.
        If alphain.action = classalphain.alphainaction.quit Then
            accept = False
        End If

        If accept Then
            For item = 0 To methods.items.Count - 1
                If alphain.text = methods.items.Item(item).name Then
                    If mode = 0 Then
                        ' ADD
                        accept = False
                    Else
                        If (item <> ignoreitem) And (mode <> 0) Then
                            accept = False
                        End If
                    End If
                End If

                ' This test rejects any match outside ignoreitem whatever the mode. With mode 0
                ' and the default ignoreitem of 0, a clash with method 0 is still caught by the
                ' test above.
                If ((alphain.text = methods.items.Item(item).name) And (item <> ignoreitem)) Then
                    accept = False
                End If
            Next
            If accept Then
                tempitem.name = alphain.text
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefs(1) + ",,,", 2, False, False, False, False, False)
            End If
        End If

        Return accept

    End Function

    ''' <summary>
    ''' Rebuilds the title and the five fixed entries, clearing the menu first when init is True. It
    ''' runs on load and after every action, so the entry text is rewritten each time a sub-dialog
    ''' returns.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)

        If init Then
            menus.clear(True)

        End If

        menus.title = lang.titles(4)

        menus.item(0).setup(lang.names(14), 0, "") ' LIST METHODS
        menus.item(1).setup(lang.names(167), 0, "") ' LIST USERS
        menus.item(2).setup(lang.names(17), 0, "") ' READING
        menus.item(3).setup(lang.names(301), 0, "") ' RECORDING
        menus.item(4).setup(lang.names(18), 0, "") ' SYSTEM
        ' The count must match the entries set up above, since menuactions dispatches on these
        ' names.
        menus.count = 5

        Me.labTitle.Font = stdfont

        Me.labTitle.Text = menus.title

        menuupdate()

    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        ' Every key press is logged as not held before the menu handles it.
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)

        ' The menu object turns the character into an action, and any action other than none runs
        ' through menuactions.
        menus.Menu_KeyPress(sender, e)
        If (menus.action <> classmenu.menuaction.none) Then
            menuactions()
        End If

    End Sub


    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' Keyboard keys reuse the soft-button handlers, so a synthetic left-button event at 0,0
        ' stands in for the mouse.
        Dim fakemouseevent As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' KeyDown only changes a button's colour; the action fires on KeyUp, mirroring a press and
        ' release.
        Select Case e.KeyCode

            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, fakemouseevent)

            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, fakemouseevent)

            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, fakemouseevent)

            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, fakemouseevent)

        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        Dim fakemouseevent As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' When buttonheld is set, the release is swallowed once and the flag cleared, so no action
        ' runs and no stats are recorded for that key.
        If Not buttonheld Then

            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)

            Select Case e.KeyCode

                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, fakemouseevent)

                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, fakemouseevent)

                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, fakemouseevent)

                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, fakemouseevent)

                Case Keys.Left
                    ' Left and Right act only on an entry flagged as a scrollbar; on any other
                    ' entry they are ignored.
                    If (menus.item(menus.curpos).flags And structuremenuitem.flagsenum.scrollbar) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If

                Case Keys.Right
                    If (menus.item(menus.curpos).flags And structuremenuitem.flagsenum.scrollbar) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If

            End Select
        Else
            buttonheld = False
        End If

    End Sub

#Region "Page Buttons"

    '  -----   Page Buttons -------------------------------------------

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Soft button A quits the page through menuactions, which sets a Cancel dialog result.
        menus.action = classmenu.menuaction.quit

        menuactions()

    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim g As Graphics

        ' Moving up or down only redraws the menu; no action is dispatched.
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

        ' Soft button D selects the current entry.
        menus.action = classmenu.menuaction.selected

        menuactions()

    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseDown

        ' Pressing only recolours the button; the release handler restores the colour and then
        ' runs the click.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN

    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseUp

        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)

    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint

        ' Each button draws its keyref label when painted; B, C and D use keyrefs 6, 7 and 8.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseDown

        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN

    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseUp

        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)

    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseDown

        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN

    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseUp

        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)

    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint

        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseDown

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN

    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseUp

        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)

    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint

        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

#End Region ' Page Buttons

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        ' The same header bitmap is redrawn with the current title and assigned to the picture box
        ' again.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        ' A full repaint draws the background, then the frame, then the menu, so the menu ends up
        ' on top of the frame.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        ' Draw the menu
        menus.drawmenu(e.Graphics)

    End Sub

    Private Sub MenuSetup_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics gathered while the form was open are saved on close.
        stats.save()
    End Sub

    ''' <summary>
    ''' Manages users through alist. Each pass lists members from index 2 onward behind two fixed
    ''' entries, so list position and member index coincide. A choice creates a user, changes the
    ''' security level or edits an existing user, and the loop ends on quit or when nobody is logged
    ''' in.
    ''' </summary>
    Private Sub listUsers()
        Dim userindex As Integer
        Dim cramount As Integer
        Dim curpos1 As Integer
        Dim topitem1 As Integer
        Dim accept As Boolean
        Dim g As Graphics
        Dim temp As String
        Dim newUserItem As String
        Dim actionItem As String
        Dim actionitemname As String
        Dim usersToShow As Integer

        ' temp is a string of zeros, pinlength characters long, used here only to measure how wide
        ' a PIN is.
        temp = New String("0"c, users.pinlength)
        accept = True
        curpos1 = 0
        topitem1 = 0

        newUserItem = ChrW(1) & "i" & ChrW(2) & lang.values(35)
        actionItem = ChrW(1) & "id" & ChrW(2) & lang.values(35)
        actionitemname = ChrW(1) & "i" & ChrW(2) & lang.names(150) & "..."

        ' One Graphics is kept for measuring text across the whole loop and is disposed after it.
        g = Me.CreateGraphics

        ' usersToShow is a width budget for names passed to trimstring. It starts at 172 and is
        ' reduced by the width of the suffix each line will carry: " - " plus a PIN-length string,
        ' or a single dot under high_cfr. For example, with pinlength 4 the width of " - 0000" is
        ' subtracted.
        usersToShow = 172

        If users.protectionlevel <> classusers.protectionlevels.high_cfr Then
            temp = " - " + temp
            usersToShow -= stringwidth(temp, stdfont, g)
        Else
            usersToShow -= stringwidth(".", stdfont, g)
        End If

        Do

            alist.clear(lang.titles(41)) ' List Users

            ' The first five members are not counted toward the limit. The entry that creates a
            ' user shows while Count - 5 is below 500, so 504 members still allow one more and 505
            ' do not.
            If users.member.Count - 5 < 500 Then
                alist.items.Add(newUserItem) ' New User
            Else
                alist.items.Add(actionItem)
            End If

            alist.items.Add(actionitemname) ' Change Security Level

            ' Members 0 and 1 are never listed; member 2 lands at list index 2, right after the
            ' two fixed entries.
            For cramount = 2 To users.member.Count - 1
                temp = users.member.Item(cramount).name

                If users.protectionlevel = classusers.protectionlevels.high_cfr Then
                    ' When trimstring returns True a dot is added to the name. Under high_cfr the
                    ' PIN is never shown.
                    If trimstring(temp, users.member.Item(cramount).name, usersToShow, enumtrimside.left, stdfont, g) Then
                        temp = temp + "."
                    End If
                Else
                    If trimstring(temp, users.member.Item(cramount).name, usersToShow, enumtrimside.left, stdfont, g) Then
                        temp = temp + ". - " + users.member.Item(cramount).pin
                    Else
                        temp = temp + " - " + users.member.Item(cramount).pin
                    End If
                End If
                alist.items.Add(temp)
            Next

            ' The position from the last selection is restored, so the list reopens where it was.
            alist.curpos = curpos1
            alist.topitem = topitem1

            alist.showdialog("", "")

            If alist.action = classalist.actionresult.selected Then

                curpos1 = alist.curpos ' retain position in list
                topitem1 = alist.topitem

                accept = True

                If CStr(alist.items.Item(alist.curpos)) = newUserItem Then
                    Dim tempUser As New classusers.classmember
                    ' A new user is built in steps, and each can cancel: login name, actual name,
                    ' PIN, then a CFR review under high_cfr. Nothing is added unless every step
                    ' passes.
                    alphain.title = lang.names(165)
                    alphain.caption = lang.names(160) + ":" ' Enter User Name
                    alphain.lcase = True
                    alphain.allowcase = False
                    alphain.maxtextlen = 14 ' Actual value must be set in alphain
                    alphain.text = ""
                    alphain.showdialog()

                    If alphain.action = classalphain.alphainaction.quit Then
                        accept = False
                    End If

                    If accept Then
                        ' The duplicate checks are passed users.member.Count as their second
                        ' argument, and a return of zero means no clash.
                        If users.duplicatename(alphain.text, users.member.Count) = 0 Then
                            tempUser.name = alphain.text
                        Else
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefs(1) + ",,,", 3, False, False, False, False, False)
                            accept = False
                        End If
                    End If

                    If accept Then
                        alphain.title = lang.names(165)
                        alphain.caption = lang.names(161) + ":" ' Enter Name
                        alphain.maxtextlen = 24 ' Actual value must be set in alphain
                        alphain.allowcase = True
                        alphain.text = ""
                        alphain.showdialog()
                        ' Case is allowed only for the actual name and is reset afterwards, so
                        ' later prompts stay lowercase.
                        alphain.allowcase = False
                        If alphain.action = classalphain.alphainaction.quit Then
                            accept = False
                        End If
                    End If

                    If accept Then
                        If users.duplicateactualname(alphain.text, users.member.Count) = 0 Then
                            tempUser.actualname = alphain.text
                        Else
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefs(1) + ",,,", 3, False, False, False, False, False)
                            accept = False
                        End If
                    End If

                    If accept Then
                        ' enterPIN writes into tempUser.pin, and a zero result cancels.
                        accept = (users.enterPIN(tempUser.pin, users.member.Count, lang.names(165), False) <> 0)
                    End If

                    If accept And (users.protectionlevel = classusers.protectionlevels.high_cfr) Then
                        MenuSetupUsersCFRReview.username = tempUser.name
                        MenuSetupUsersCFRReview.actname = tempUser.actualname

                        If MenuSetupUsersCFRReview.ShowDialog() = Windows.Forms.DialogResult.No Then
                            accept = False
                        End If

                    End If

                    If accept Then
                        users.add(tempUser)
                        ' After add, the new user is taken to be the last member. Its rights and
                        ' user dialogs are shown before it is saved and logged.
                        userindex = users.member.Count - 1

                        MenuSetupUsersRights.userindex = userindex
                        MenuSetupUsersRights.ShowDialog()
                        MenuSetupUsersUser.userindex = userindex
                        MenuSetupUsersUser.ShowDialog()
                        users.member.Item(userindex).save(False)
                        syslog.add(classsyslog.types.settingschanged, "User " + tempUser.name + " created.")
                    End If
                ElseIf CStr(alist.items.Item(alist.curpos)) = actionItem Then

                ElseIf CStr(alist.items.Item(alist.curpos)) = actionitemname Then
                    ' accept is False here, so the delete check below is skipped for this branch.
                    accept = False
                    Dim extraText As String
                    extraText = ""

                    Dim oldusers As New classusers
                    ' A snapshot of the user settings, restored if a PIN length change is
                    ' declined.
                    users.copysettings(oldusers)


                    Dim oldlength As Integer

                    ' After autolist, users.protectionlevel is what the code below treats as the
                    ' chosen level.
                    alist.autolist(users.protectionlevel, lang.names(150), 73, 4)

                    oldlength = users.pinlength
                    If alist.action = classalist.actionresult.selected Then
                        If users.protectionlevel = classusers.protectionlevels.custom Then
                            MenuSetupUsersCustom.ShowDialog()
                        Else
                            users.setpresetprotectionlevel()
                        End If

                        ' A new PIN length needs confirmation through a popup, and a result of 4
                        ' counts as confirmed. Custom and preset levels use different message
                        ' texts.
                        If users.pinlength <> oldlength Then
                            Dim accept1 As Boolean
                            If users.protectionlevel <> classusers.protectionlevels.custom Then
                                accept1 = (msgpopup.showdialog(lang.dialogs(9), lang.dialogsmulti(135, 136, 137, 138, 139), lang.keyrefsmuli(0, 0, 18, 19), 4, False, False, False, False, False) = 4)
                            Else
                                accept1 = (msgpopup.showdialog(lang.dialogs(9), lang.dialogsmulti(140, 141, 142, 143, 139), lang.keyrefsmuli(0, 0, 18, 19), 4, False, False, False, False, False) = 4)
                            End If
                            If accept1 Then
                                Dim pinLeft As String
                                ' Members 2, 3 and 4 get zero-padded PINs, each ending in a fixed
                                ' three-digit suffix. pinlength must therefore be at least 3, or
                                ' New String throws on a negative count; pinlength 6 gives three
                                ' zeros of padding.
                                pinLeft = New String("0"c, users.pinlength - 3)
                                users.member.Item(2).pin = pinLeft + "000"
                                users.member.Item(2).save(False)
                                users.member.Item(3).pin = pinLeft + "355"
                                users.member.Item(3).save(False)
                                users.member.Item(4).pin = pinLeft + "123"
                                users.member.Item(4).save(False)
                                ' Removing member 5 repeatedly until five remain deletes every
                                ' user added beyond the first five.
                                While users.member.Count > 5
                                    users.remove(users.member.Item(5).name)
                                End While
                                oldlength = users.pinlength
                                extraText = " PIN length changed, all custom users deleted."
                            Else
                                ' Declining restores the whole snapshot, including the old level,
                                ' so no level change is logged below.
                                oldusers.copysettings(users)
                            End If
                        End If

                        ' Only a real level change is logged, with the PIN reset note when it
                        ' applied; the settings are saved either way.
                        If users.protectionlevel <> oldusers.protectionlevel Then
                            syslog.add(classsyslog.types.securitychanged, "Security level changed (" + users.protectionlevel.ToString + ")." + extraText)
                        End If

                        users.savesettingtodatabase()
                    End If
                Else
                    'EXISTING USER
                    userindex = alist.curpos + 2 - 2
                    ' Because two fixed entries precede member 2, list position equals member
                    ' index: picking position 3 edits member 3.
                    MenuSetupUsersUser.userindex = userindex
                    MenuSetupUsersUser.ShowDialog()
                    'user has been edited
                End If

                If accept Then
                    ' If the user dialog set deleteuser, the member is removed by name. When the
                    ' removed user was last in the list, the cursor goes back to the top.
                    If MenuSetupUsersUser.deleteuser Then
                        users.remove(users.member.Item(userindex).name)

                        If userindex = users.member.Count Then
                            curpos1 = 0
                            topitem1 = 0
                        End If
                    End If
                End If

                ' Resetting the action keeps the loop running after any selection.
                alist.action = classalist.actionresult.none
            End If
        Loop Until (alist.action = classalist.actionresult.quit) Or (users.loggedin = 0)

        g.Dispose()

    End Sub

End Class
