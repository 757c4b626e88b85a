''' <summary>
''' Edits the global methodtoedit (a copy made by the caller, which compares it with `different`
''' and saves it). titletype 0 edits the mode (methods off), 1 a method. allowadvanced adds the
''' stability, limits, secondary scale and equation items; allowdelete adds Delete, which sets
''' deletemethod and closes with methodtoedit back as it came in (the stored method, by whose name
''' the caller deletes). headercolour (when set) colours the header while the form is open.
''' </summary>
Public Class MenuSetupMethodItem
    ''' <summary>
    ''' A single header bitmap is reused by every tick of the header timer.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    Private stats As New PRILATEC.stats.classStatsForm(Me.ToString)
    Public buttonheld As Boolean
    ''' <summary>
    ''' allowdelete, allowadvanced and titletype are set by the caller before ShowDialog. They are
    ''' read on every setuptext, so they decide the item list for the whole session.
    ''' </summary>
    Public allowdelete As Boolean = True
    Public allowadvanced As Boolean = True
    Public titletype As Integer = 1
    ''' <summary>
    ''' Color.Empty means keep the current global header colour. FormClosed sets this back to Empty
    ''' so a later opening does not inherit it.
    ''' </summary>
    Public headercolour As Color = Color.Empty
    ''' <summary>
    ''' Set only by a confirmed Delete, for the caller to read after the form closes.
    ''' </summary>
    Public deletemethod As Boolean
    ''' <summary>
    ''' The global header colour found at load, put back in FormClosed.
    ''' </summary>
    Private previousheadercolour As Color
    ''' <summary>
    ''' Snapshot of methodtoedit taken in Load before any edit; a confirmed Delete copies it back.
    ''' </summary>
    Private stored As New classmethods.classmethod
    ' What each shown item edits, by position (the list depends on the method's scale).
    Private Enum itemkinds
        name
        scale
        tc
        settemp
        resol
        tubelength
        multi
        range
        eqconst
        stability
        limits
        secondary
        delete
    End Enum
    ''' <summary>
    ''' Rebuilt on every setuptext: kinds(n) is the field shown at menu position n. setuptext,
    ''' menuupdate and menuactions all dispatch through it, so they always agree on what a position
    ''' means.
    ''' </summary>
    Private kinds As New List(Of itemkinds)

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = CreateGraphics()
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        BackColor = backgroundcolour
        ' The previous colour is saved before the override so FormClosed can put it back.
        previousheadercolour = globalheadercolour
        ' Taken before the first setuptext and before any edit, so stored holds the method as it
        ' came in.
        methodtoedit.copycontents(stored)
        If headercolour <> Color.Empty Then globalheadercolour = headercolour
        setuptext(True)
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    Private Function equation() As Integer
        ' Looks up the method's scale by name. An unknown scale returns 0, so the scale-dependent
        ' items are then chosen as for equation 0.
        Dim i As Integer = scales.findindex(methodtoedit.scale, True)
        If i < 0 Then Return 0
        Return scales.items(i).equation
    End Function

    Private Function scalenames() As String()
        ' Names are kept in the order of scales.items, so an index picked from this list maps
        ' straight back through scales.items(i).
        Dim list As New List(Of String)
        For i As Integer = 0 To scales.items.Count - 1
            list.Add(scales.items(i).name)
        Next
        Return list.ToArray
    End Function

    Private Function tcnames() As String()
        Dim list As New List(Of String)
        For i As Integer = 0 To tcs.items.Count - 1
            list.Add(tcs.items(i).name)
        Next
        Return list.ToArray
    End Function

    Sub setuptext(Optional ByVal init As Boolean = False)
        Dim n As Integer
        If init Then menus.clear(True)
        ' titletype 0 shows a fixed title. 1 appends the method name, so a rename shows in the
        ' title after the next rebuild.
        If titletype = 0 Then
            menus.title = lang.names(357)
        Else
            menus.title = lang.names(138) & methodtoedit.name
        End If
        ' The list is built fresh from the method's current scale. Changing the scale can
        ' therefore add or drop items and move later ones to other positions.
        kinds.Clear()
        ' The built-in span method keeps its name: calibration finds it by that name.
        If titletype = 1 And allowdelete And methodtoedit.name <> "span" Then kinds.Add(itemkinds.name)
        kinds.Add(itemkinds.scale)
        kinds.Add(itemkinds.tc)
        If instrument.usepeltier Then kinds.Add(itemkinds.settemp)
        kinds.Add(itemkinds.resol)
        kinds.Add(itemkinds.tubelength)
        ' Multiplier for equations 1, 100 and 101; range for 100 only; a fixed concentration or
        ' specific rotation for 102 and 103 (optics.vb).
        If equation() = SCALEI_UDS Or equation() = SCALEI_A Or equation() = SCALEI_Z Then kinds.Add(itemkinds.multi)
        If equation() = SCALEI_A Then kinds.Add(itemkinds.range)
        If allowadvanced Then
            If equation() = SCALEI_SR Or equation() = SCALEI_CON Then kinds.Add(itemkinds.eqconst)
            kinds.Add(itemkinds.stability)
            kinds.Add(itemkinds.limits)
            kinds.Add(itemkinds.secondary)
        End If
        If allowdelete Then kinds.Add(itemkinds.delete)
        ' Labels are set position by position from kinds. The second setup argument is 3 only for
        ' resol, range and stability, the three items the Left/Right branch of menuactions steps.
        For n = 0 To kinds.Count - 1
            Select Case kinds(n)
                ' TrimEnd strips trailing colons from label texts reused here as item names.
                Case itemkinds.name : menus.item(n).setup(lang.names(76).TrimEnd(":"c), 1, "")
                Case itemkinds.scale : menus.item(n).setup(lang.names(102).TrimEnd(":"c), 1, "")
                Case itemkinds.tc : menus.item(n).setup(lang.names(90).TrimEnd(":"c), 1, "")
                Case itemkinds.settemp : menus.item(n).setup(lang.names(52), 1, "")
                Case itemkinds.resol : menus.item(n).setup(lang.names(27), 3, "")
                Case itemkinds.tubelength : menus.item(n).setup(lang.names(330), 1, "")
                Case itemkinds.multi : menus.item(n).setup(lang.names(175), 1, "")
                Case itemkinds.range : menus.item(n).setup(lang.names(176), 3, "")
                Case itemkinds.eqconst
                    ' SCALEI_SR gets label 191; any other equation reaching this case gets label
                    ' 193.
                    If equation() = SCALEI_SR Then
                        menus.item(n).setup(lang.names(191).TrimEnd(":"c), 1, "")
                    Else
                        menus.item(n).setup(lang.names(193).TrimEnd(":"c), 1, "")
                    End If
                Case itemkinds.stability : menus.item(n).setup(lang.names(358), 3, "")
                Case itemkinds.limits : menus.item(n).setup(lang.names(359), 1, "")
                Case itemkinds.secondary : menus.item(n).setup(lang.names(360), 1, "")
                Case itemkinds.delete : menus.item(n).setup(lang.names(61), 0, "")
            End Select
        Next
        ' count follows kinds, so positions beyond the current list are no longer shown after the
        ' list shrinks.
        menus.count = kinds.Count
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    Sub menuupdate()
        ' Values are refreshed for every shown item on each rebuild; positions are matched through
        ' kinds, never by a fixed number.
        For n As Integer = 0 To kinds.Count - 1
            With methodtoedit
                Select Case kinds(n)
                    Case itemkinds.name : menus.item(n).value = .name
                    Case itemkinds.scale : menus.item(n).value = .scale
                    Case itemkinds.tc : menus.item(n).value = .tc
                    ' One decimal with °C appended; for example, a set temperature of 20 shows as
                    ' 20.0°C.
                    Case itemkinds.settemp : menus.item(n).value = .settemp.ToString("0.0") & "°C"
                    ' Resolution texts start at lang.values entry 23, the same base that the
                    ' resolution list in menuactions uses; resol 2 shows lang.values(25).
                    Case itemkinds.resol : menus.item(n).value = lang.values(23 + .resol)
                    Case itemkinds.tubelength : menus.item(n).value = .tubelength.ToString("0") & "mm"
                    Case itemkinds.multi : menus.item(n).value = .multi.ToString("0.00")
                    ' Range texts start at entry 90, matching the seven-entry list and the 0 to 6
                    ' toggle in menuactions.
                    Case itemkinds.range : menus.item(n).value = lang.values(90 + .range)
                    Case itemkinds.eqconst
                        ' The OFFSET slot works as a switch. At 1, the stored value is shown:
                        ' SPARE0 to four decimals for SR, SCALER to two for the others. Any other
                        ' value shows lang.values(7), the same text as the first choice in the
                        ' limits and secondary lists.
                        If .eqconsts(optics.EQCONTS_OFFSET) = 1 Then
                            If equation() = SCALEI_SR Then
                                menus.item(n).value = .eqconsts(optics.EQCONTS_SPARE0).ToString("0.0000")
                            Else
                                menus.item(n).value = .eqconsts(optics.EQCONTS_SCALER).ToString("0.00")
                            End If
                        Else
                            menus.item(n).value = lang.values(7)
                        End If
                    Case itemkinds.stability : menus.item(n).value = .stability.modeString()
                    Case itemkinds.limits
                        ' Shows how many limits exist, or the empty text when there are none.
                        If .limits.items.Count = 0 Then
                            menus.item(n).value = lang.values(7)
                        Else
                            menus.item(n).value = .limits.items.Count.ToString
                        End If
                    Case itemkinds.secondary
                        ' A secondary scale shows its name, equal shows lang.values(175), and any
                        ' other mode shows the empty text.
                        If .secmode = classmethods.classmethod.secomodes.sec Then
                            menus.item(n).value = .secscale
                        ElseIf .secmode = classmethods.classmethod.secomodes.equal Then
                            menus.item(n).value = lang.values(175)
                        Else
                            menus.item(n).value = lang.values(7)
                        End If
                End Select
            End With
        Next
    End Sub

    ''' <summary>
    ''' Numeric entry on a method field, titled by the current item. The field is only changed when
    ''' a value is entered.
    ''' </summary>
    Private Sub enternumber(ByRef field As Single, ByVal dform As Integer, ByVal min As Double, ByVal max As Double, Optional ByVal caption As String = "")
        ' The field is copied to a Double for the entry dialog. It is written back, converted to
        ' Single, only when numin reports entered; a quit leaves it unchanged.
        Dim value As Double = field
        ' An empty caption falls back to lang.names(101).
        If caption = "" Then caption = lang.names(101)
        ' The entry dialog is titled by the current menu item and limited to min through max.
        numin.showdialoglimitedrange(menus.item(menus.curpos).name, caption, value, dform, "", classnumin.states.negative, classnumin.states.negative, min, max, False)
        If numin.action = classnumin.actionresults.entered Then field = CSng(value)
    End Sub

    Private Sub editstability()
        ' The mode is picked from three choices, and the values asked next depend on the mode
        ' chosen.
        Dim s As classmethods.classmethod.classstability = methodtoedit.stability
        Dim modes() As String = {lang.values(41), lang.values(42), lang.values(44)}
        Dim value As Single
        alist.autolistfromarray(s.mode, menus.item(menus.curpos).name, modes, False)
        ' Quitting the mode list leaves everything unchanged. Quitting a later number entry keeps
        ' the new mode and any earlier answers.
        If alist.action = classalist.actionresult.quit Then Exit Sub
        If s.mode = classmethods.classmethod.classstability.STABDELAY Then
            ' noof goes through a Single for enternumber and back through CByte; the 1 to 255
            ' range keeps the conversion in bounds, so an entered 10 is stored as 10.
            value = s.noof
            enternumber(value, 3, 1, 255)
            s.noof = CByte(value)
        ElseIf s.mode = classmethods.classmethod.classstability.STABSMART Then
            alist.autolist(s.parameter, menus.item(menus.curpos).name, 36, 2)
            enternumber(s.value, 49, 0, 9.999)
            value = s.noof
            enternumber(value, 3, 1, 255)
            s.noof = CByte(value)
        End If
    End Sub

    ''' <summary>
    ''' Up to three limits: pick a slot, then its parameter (none removes it), then lower and upper.
    ''' </summary>
    Private Sub editlimits()
        Dim l As classmethods.classmethod.classlimits = methodtoedit.limits
        ' In parameters, index 0 is the empty choice and indexes 1 to 3 stand for limit parameters
        ' 0 to 2. The shift of one is undone when the choice is stored.
        Dim slots As New List(Of String), parameters() As String = {lang.values(7), lang.values(87), lang.values(88), lang.values(89)}
        Dim slot As Integer = 0, parameter As Integer
        Dim item As classmethods.classmethod.classlimits.classlimititem
        For i As Integer = 0 To l.items.Count - 1
            ' Each existing limit is listed as its number, its parameter text from lang.values(87
            ' + parameter), then lower and upper.
            slots.Add((i + 1).ToString & ". " & lang.values(87 + l.items(i).parameter) & " " & l.items(i).lower.ToString & " - " & l.items(i).upper.ToString)
        Next
        ' An empty slot is offered only while fewer than three limits exist; with three, only
        ' existing limits can be picked.
        If l.items.Count < 3 Then slots.Add((l.items.Count + 1).ToString & ". " & lang.values(7))
        alist.autolistfromarray(slot, menus.item(menus.curpos).name, slots.ToArray, False)
        If alist.action = classalist.actionresult.quit Then Exit Sub
        parameter = 0
        ' An existing slot preselects its parameter plus one; the new slot preselects the empty
        ' choice.
        If slot < l.items.Count Then parameter = CInt(l.items(slot).parameter) + 1
        alist.autolistfromarray(parameter, menus.item(menus.curpos).name, parameters, False)
        If alist.action = classalist.actionresult.quit Then Exit Sub
        ' The empty choice on an existing slot removes it, and later limits move up one place. On
        ' the new slot nothing is added.
        If parameter = 0 Then
            If slot < l.items.Count Then l.items.RemoveAt(slot)
        Else
            If slot < l.items.Count Then
                item = l.items(slot)
            Else
                item = New classmethods.classmethod.classlimits.classlimititem
                ' A new limit is appended before its values are entered, so it stays in the list
                ' even if both number entries are quit.
                l.items.Add(item)
            End If
            item.parameter = CType(parameter - 1, classmethods.classmethod.classlimits.parameters)
            enternumber(item.lower, 44, -9999, 9999)
            ' The upper bound uses the lower one just entered as its minimum; for example, a lower
            ' of 5 allows an upper from 5 to 9999.
            enternumber(item.upper, 44, item.lower, 9999)
        End If
        ' count is set to the list length after every path that reaches here, including removal.
        l.count = CByte(l.items.Count)
    End Sub

    Private Sub editsecondary()
        Dim modes() As String = {lang.values(7), lang.values(174), lang.values(175)}
        ' The modes list order must follow the numeric values of secomodes, because the picked
        ' index is cast straight back.
        Dim mode As Integer = CInt(methodtoedit.secmode)
        Dim i As Integer
        alist.autolistfromarray(mode, menus.item(menus.curpos).name, modes, False)
        If alist.action = classalist.actionresult.quit Then Exit Sub
        ' The mode is stored before the scale questions, so quitting those lists keeps the new
        ' mode.
        methodtoedit.secmode = CType(mode, classmethods.classmethod.secomodes)
        If methodtoedit.secmode = classmethods.classmethod.secomodes.sec Then
            ' An unknown secondary scale preselects index 0. A quit on this list keeps the old
            ' secscale but still goes on to the tc list.
            i = Math.Max(scales.findindex(methodtoedit.secscale, True), 0)
            alist.autolistfromarray(i, lang.names(102).TrimEnd(":"c), scalenames(), False)
            If alist.action = classalist.actionresult.selected Then methodtoedit.secscale = scales.items(i).name
            i = Math.Max(tcs.findindex(methodtoedit.sectc, True), 0)
            alist.autolistfromarray(i, lang.names(90).TrimEnd(":"c), tcnames(), False)
            If alist.action = classalist.actionresult.selected Then methodtoedit.sectc = tcs.items(i).name
            ' The secondary resolution uses the same text base 23 and the same count as the main
            ' resolution.
            alist.autolist(methodtoedit.secresol, lang.names(27), 23, instrument.maxresol + 1)
        End If
    End Sub

    Sub menuactions()
        Dim backupmenus As New classmenu
        Dim i As Integer
        Dim value As Single
        ' Scratch copy for the name dialog: methodtoedit.name changes only when requestProfileName
        ' returns a non-zero result.
        Dim temp As New classmethods.classmethod

        timerUpdateHeader.Enabled = False
        menus.backupto(backupmenus)

        ' curpos is checked against kinds because a scale change can shorten the list between
        ' rebuilds.
        If menus.curpos < kinds.Count AndAlso (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                Select Case kinds(menus.curpos)
                    Case itemkinds.name
                        methodtoedit.copycontents(temp)
                        ' The method's index in methods is passed along, or 0 when the name is not
                        ' found there.
                        If My.Forms.MenuSetup.requestProfileName(temp, 1, CByte(Math.Max(methods.findindex(methodtoedit.name), 0))) <> 0 Then methodtoedit.name = temp.name
                    Case itemkinds.scale
                        i = Math.Max(scales.findindex(methodtoedit.scale, True), 0)
                        alist.autolistfromarray(i, menus.item(menus.curpos).name, scalenames(), False)
                        ' After a scale change, the setuptext call at the end rebuilds the list
                        ' for the new equation.
                        If alist.action = classalist.actionresult.selected Then methodtoedit.scale = scales.items(i).name
                    Case itemkinds.tc
                        i = Math.Max(tcs.findindex(methodtoedit.tc, True), 0)
                        alist.autolistfromarray(i, menus.item(menus.curpos).name, tcnames(), False)
                        If alist.action = classalist.actionresult.selected Then methodtoedit.tc = tcs.items(i).name
                    Case itemkinds.settemp
                        selectsettemp()
                    Case itemkinds.resol
                        alist.autolist(methodtoedit.resol, menus.item(menus.curpos).name, 23, instrument.maxresol + 1)
                    Case itemkinds.tubelength
                        ' Tube length is limited to 1 through 999 and shown in whole millimetres.
                        enternumber(methodtoedit.tubelength, 3, 1, 999)
                    Case itemkinds.multi
                        ' Multiplier is limited to 0.01 through 99.99 and shown with two decimals.
                        enternumber(methodtoedit.multi, 34, 0.01, 99.99)
                    Case itemkinds.range
                        alist.autolist(methodtoedit.range, menus.item(menus.curpos).name, 90, 7)
                    Case itemkinds.eqconst
                        ' 0 switches the fixed value off, so it is asked at each reading again.
                        If equation() = SCALEI_SR Then
                            ' SR takes 0 to 500 into SPARE0; other equations take -36000 to 36000
                            ' into SCALER.
                            enternumber(methodtoedit.eqconsts(optics.EQCONTS_SPARE0), 74, 0, 500)
                            value = methodtoedit.eqconsts(optics.EQCONTS_SPARE0)
                        Else
                            enternumber(methodtoedit.eqconsts(optics.EQCONTS_SCALER), 35, -36000, 36000)
                            value = methodtoedit.eqconsts(optics.EQCONTS_SCALER)
                        End If
                        ' CInt(True) is -1 in Visual Basic, so Abs turns any non-zero value into 1
                        ' and zero into 0. Entering 12.5 sets OFFSET to 1; entering 0 sets it to
                        ' 0.
                        methodtoedit.eqconsts(optics.EQCONTS_OFFSET) = Math.Abs(CInt(value <> 0))
                    Case itemkinds.stability
                        editstability()
                    Case itemkinds.limits
                        editlimits()
                    Case itemkinds.secondary
                        editsecondary()
                    Case itemkinds.delete
                        ' Delete goes ahead only when the confirmation returns 4.
                        If msgpopup.showdialog(lang.dialogs(9), lang.dialogs(582) & lang.dialogs(3), lang.keyrefsmuli(1, 0, 18, 19), 4, False, False, False, False, False) = 4 Then
                            deletemethod = True
                            ' Edits from this session are dropped: methodtoedit gets the loaded
                            ' snapshot back before the form closes.
                            stored.copycontents(methodtoedit)
                            menus.action = classmenu.menuaction.quit
                        End If
                End Select
                ' Keeps the quit set by Delete so the form closes below; every other finished edit
                ' clears the action.
                If menus.action <> classmenu.menuaction.quit Then menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then
                Select Case kinds(menus.curpos)
                    Case itemkinds.resol
                        ' resol and the stability mode pass through the Integer i for
                        ' togglesetting, then go back through CByte.
                        i = methodtoedit.resol
                        togglesetting(i, 0, instrument.maxresol, menus.action, 1)
                        methodtoedit.resol = CByte(i)
                    Case itemkinds.range
                        togglesetting(methodtoedit.range, 0, 6, menus.action, 1)
                    Case itemkinds.stability
                        i = methodtoedit.stability.mode
                        togglesetting(i, 0, 2, menus.action, 1)
                        methodtoedit.stability.mode = CByte(i)
                End Select
                menus.action = classmenu.menuaction.none
            End If
        End If

        ' Both Delete and the A key close with Cancel; the caller tells them apart by
        ' deletemethod.
        If (menus.action And classmenu.menuaction.quit) <> 0 Then
            DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            menus.restorefrom(backupmenus)
            ' setuptext rebuilds kinds from the possibly changed scale before the values are shown
            ' again.
            setuptext()
            timerUpdateHeader_Tick(New Object, New System.EventArgs)
            ' Redraws the items through CreateGraphics instead of Refresh, so the frame and
            ' background are not repainted here.
            Dim g As Graphics = CreateGraphics()
            menus.drawmenu(g)
            g.Dispose()
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    Private Sub MenuSetupMethodItem_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' The colour is put back on every way out, Delete and quit alike.
        globalheadercolour = previousheadercolour
        headercolour = Color.Empty
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Each character is logged before the menu turns it into an action; any action set is run
        ' at once.
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then menuactions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Keys drive the soft-button handlers through a dummy left-button event; key down only
        ' colours the button.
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
                    ' Only flag-2 items react to Left or Right, which menuactions then handles in
                    ' its stepping branch.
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
    ''' Reached only from the A MouseUp handler, so quitting happens on release.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Moving the cursor redraws only the items.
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
        ' Pressed colour only; MouseUp restores the colour and runs the action.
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
        ' Header redrawn into the one bitmap on every tick.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As PaintEventArgs) Handles Me.Paint
        ' A full repaint clears to the background, draws the frame, then the items.
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics collected on this form are written when it closes.
        stats.save()
    End Sub
End Class
