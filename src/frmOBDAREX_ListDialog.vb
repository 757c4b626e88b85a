''' <summary>
''' A modal list picker that shows the shared alist object with a cursor and closes with
''' DialogResult OK (select or hold) or Cancel (quit). The four soft buttons and the keyboard share
''' one press-timing scheme: a key's KeyDown calls the matching button's MouseDown, which starts
''' timerKeydown, and its KeyUp calls that button's MouseUp. If the release comes while the timer
''' still runs it is a short click; if the timer ticks first it is a long click. Digit keys jump
''' straight to items 1–10. On load the cursor is clamped, saved for cancel, and per-item enabled
''' flags are built from the item text, which listactions checks before accepting a select.
''' </summary>
Public Class frmOBDAREX_ListDialog
    ''' <summary>
    ''' Letter of the soft button being held, read by the timer tick to choose which long click to
    ''' run; each key press clears it first.
    ''' </summary>
    Friend softKeyDown As Char
    ''' <summary>
    ''' Digit of the number key last pressed, so the timer tick can treat a held digit as a hold on
    ''' that item.
    ''' </summary>
    Friend lastkeydown As Char
    ''' <summary>
    ''' Set by KeyDown and cleared on load, so KeyUp ignores the release of a key that was pressed
    ''' before this dialog opened.
    ''' </summary>
    Private keydownhappened As Boolean
    ''' <summary>
    ''' Cursor position after load clamping, put back on quit so the caller sees the selection
    ''' unchanged.
    ''' </summary>
    Private initialcurpos As Integer
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' One flag per list item, built by populate_itemenabled and read by listactions with curpos as
    ''' index.
    ''' </summary>
    Private itemenabled() As Boolean

    'useful routines graphics and stuff
    Private Sub frmMeasurementDisplay_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' While a press is being timed, repeated KeyDown events from a held key are skipped, so
        ' the timing is not restarted.
        If Not timerKeydown.Enabled Then
            softKeyDown = ""
            lastkeydown = ""
            keydownhappened = True
            ' Dummy mouse args let the keys reuse the soft buttons' press and release handlers.
            Dim dummyMouse As New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape 'user wants to escape the current process, cancel and select item before
                    picboxSoftA_MouseDown(sender, dummyMouse)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseDown(sender, dummyMouse)

                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseDown(sender, dummyMouse)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseDown(sender, dummyMouse)
                ' Top-row digits are Keys.D0–D9 (48–57), so index is the digit's value, with 0
                ' mapped to 10. Keys 1–9 and 0 therefore pick items 1–10; for example key 3 sets
                ' curpos 2. Starting the timer lets a held digit reach the tick.
                Case 48 To 57
                    lastkeydown = Chr(e.KeyCode)
                    Dim index As Byte
                    index = e.KeyCode - Keys.D0
                    If index = 0 Then index = 10
                    ' A digit past the end of the list is ignored.
                    If index <= alist.items.Count Then
                        timerKeydown.Enabled = True
                        alist.curpos = index - 1
                        Dim g As Graphics = Me.CreateGraphics
                        alist.drawlist(g)
                        g.Dispose()
                    End If
                ' Keypad digits are NumPad0–9 (96–105) and get the same 1–10 mapping through
                ' KeyValue.
                Case 96 To 105
                    'For the numeric keypad
                    lastkeydown = Chr(e.KeyCode - Keys.D0)
                    Dim index As Byte
                    index = e.KeyValue - Keys.NumPad0
                    If index = 0 Then index = 10
                    If index <= alist.items.Count Then
                        timerKeydown.Enabled = True
                        alist.curpos = index - 1
                        Dim g As Graphics = Me.CreateGraphics
                        alist.drawlist(g)
                        g.Dispose()
                    End If
            End Select
        End If
    End Sub
    Private Sub frmMeasurementDisplay_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        If keydownhappened Then
            Dim g As Graphics = Me.CreateGraphics
            Dim dummyMouse As New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, dummyMouse)
                Case Keys.F2, Keys.Up
                    'user wants to go up
                    picboxSoftB_MouseUp(sender, dummyMouse)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, dummyMouse)
                Case Keys.F4, Keys.Enter
                    'user wants to select/confirm the current item
                    picboxSoftD_MouseUp(sender, dummyMouse)
                ' Left moves up five, clamped at 0; the window scrolls back five when the cursor
                ' leaves it. For example, curpos 7 with topitem 5 gives curpos 2 and topitem 0.
                Case Keys.Left  'perform pageup go up 5
                    alist.curpos = alist.curpos - 5
                    If alist.curpos < 0 Then alist.curpos = 0
                    If alist.curpos < alist.topitem Then alist.topitem = alist.topitem - 5
                    alist.drawlist(g)
                ' Right moves down five, clamped at the last item. The window shows rows topitem
                ' to topitem+9, so it advances five once the cursor passes that. For example, with
                ' 20 items, curpos 8 and topitem 0, curpos becomes 13 and topitem becomes 5.
                Case Keys.Right 'perform page down, go down 5
                    menus.action = classmenu.menuaction.right
                    alist.curpos = alist.curpos + 5
                    If alist.curpos > alist.items.Count - 1 Then alist.curpos = alist.items.Count - 1
                    If alist.curpos > alist.topitem + 9 Then alist.topitem = alist.topitem + 5
                    alist.drawlist(g)
                ' On a digit release the cursor is set and confirmed through D's MouseUp. That
                ' only clicks if the timer is still enabled, so a hold already handled by the tick
                ' is not also selected.
                Case 48 To 57
                    Dim index As Byte
                    index = e.KeyCode - Keys.D0
                    If index = 0 Then index = 10
                    If index <= alist.items.Count Then
                        alist.curpos = index - 1
                        ' If the item is above the window, topitem snaps to the multiple of five
                        ' at or below it, e.g. curpos 7 gives topitem 5.
                        If alist.curpos < alist.topitem Then alist.topitem = (alist.curpos \ 5) * 5
                        picboxSoftD_MouseUp(sender, dummyMouse)
                        'replicate actions for numberic keypad
                    End If
                Case 96 To 105
                    Dim index As Byte
                    index = e.KeyValue - Keys.NumPad0
                    If index = 0 Then index = 10
                    If index <= alist.items.Count Then
                        alist.curpos = index - 1
                        If alist.curpos < alist.topitem Then alist.topitem = (alist.curpos \ 5) * 5
                        picboxSoftD_MouseUp(sender, dummyMouse)
                        'replicate actions for numberic keypad
                    End If
            End Select
            g.Dispose()

        End If

    End Sub
    ''' <summary>
    ''' Cancel: restores the saved cursor and sets quit, which listactions turns into
    ''' DialogResult.Cancel.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'exit without selecting
        alist.action = classalist.actionresult.quit
        alist.curpos = initialcurpos
        listactions()
    End Sub
    ''' <summary>
    ''' Empty, so holding A past the timer does nothing: the tick disables the timer, and the later
    ''' MouseUp then skips the click.
    ''' </summary>
    Private Sub picboxSoftA_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    'go UP on list
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Up moves the cursor one row; from the first item it wraps to the last.
        If alist.curpos > 0 Then
            alist.curpos = alist.curpos - 1
        Else
            'wraparound
            alist.curpos = alist.items.Count - 1
            'if the number of items <10 then scroll to top
            If alist.items.Count <= 10 Then
                alist.topitem = 0
            Else
                'else scroll to bottom of list and the top slot
                'of the list should be at the top of the list
                alist.topitem = ((alist.items.Count - 1) \ 5) * 5 - 5
            End If
        End If
        ' Normal upward scroll by one page of five when the cursor passes the top row.
        If alist.curpos < alist.topitem Then alist.topitem = alist.topitem - 5
        Dim g As Graphics = Me.CreateGraphics
        alist.drawlist(g)
        g.Dispose()
    End Sub
    Private Sub picboxSoftB_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    'go DOWN on list
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Down moves one row; past the last item it wraps to the first and resets the window.
        If alist.curpos < alist.items.Count - 1 Then
            alist.curpos = alist.curpos + 1
        Else
            'wraparound
            alist.curpos = 0
            alist.topitem = 0
        End If
        ' Scroll down five when the cursor passes the tenth visible row.
        If alist.curpos > alist.topitem + 9 Then alist.topitem = alist.topitem + 5
        Dim g As Graphics = Me.CreateGraphics
        alist.drawlist(g)
        g.Dispose()
    End Sub
    Private Sub picboxSoftC_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only an in-range cursor is sent to listactions; whether the select closes the dialog
        ' depends on the item's enabled flag.
        If alist.curpos < alist.items.Count Then
            alist.action = classalist.actionresult.selected
            listactions()
        End If
    End Sub
    Private Sub picboxSoftD_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A long press reports held, which listactions accepts even for a disabled item.
        If alist.curpos < alist.items.Count Then
            alist.action = classalist.actionresult.held
            listactions()
        End If
    End Sub

    'graphicstuff and useful routines

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        ' Press: highlight the button, record which one and start timing; a release before the
        ' tick is a short click.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"
        timerKeydown.Enabled = True
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        ' The timer is still enabled only if the press was short; the tick disables it, so a long
        ' press never also fires a short click.
        If timerKeydown.Enabled Then
            picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
            timerKeydown.Enabled = False
            picboxSoftA_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft button paints its caption from lang.keyrefs: A uses entry 1, B 6, C 7 and D 8.
        drawbutton(lang.keyrefs(1), (e.Graphics), picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
        softKeyDown = "B"
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        If timerKeydown.Enabled Then
            picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
            timerKeydown.Enabled = False
            picboxSoftB_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), (e.Graphics), picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
        softKeyDown = "C"
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        If timerKeydown.Enabled Then
            picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
            timerKeydown.Enabled = False
            picboxSoftC_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), (e.Graphics), picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
        softKeyDown = "D"
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        If timerKeydown.Enabled Then
            picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
            timerKeydown.Enabled = False
            picboxSoftD_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), (e.Graphics), picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        'Tvpr061 Generic program to update the header
        drawHeader(headerbitmap, Me.labTitle.Text)
        Me.picboxHeaderInfo.Image = headerbitmap
    End Sub
    Private Sub timerKeydown_Tick_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerKeydown.Tick
        ' Runs when a press outlasts the timer interval. Disabling first makes the pending MouseUp
        ' skip its short click; the held button is greyed and its long click is run.
        timerKeydown.Enabled = False
        If softKeyDown = "A" Then
            picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY
            picboxSoftA_LongClick(sender, e)
        ElseIf softKeyDown = "B" Then
            picboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY
            picboxSoftB_LongClick(sender, e)
        ElseIf softKeyDown = "C" Then
            picboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY
            picboxSoftC_LongClick(sender, e)
        ElseIf softKeyDown = "D" Then
            picboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY
            picboxSoftD_LongClick(sender, e)
        ElseIf lastkeydown >= "0" And lastkeydown <= "9" Then
            'if doing a menu and the screen is meant to allow you to hold to modify menu item
            If alist.allowhold Then
                picboxSoftD_LongClick(sender, e)
            Else
                picboxSoftD_Click(sender, e)
            End If
        End If
    End Sub
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' The frame is drawn before the list so the list lies on top.
        drawmenuframe(e.Graphics, True)
        alist.drawlist(e.Graphics)
    End Sub
    Private Sub frmOBDAREX_MenuMethod_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = Me.CreateGraphics
        ' Soft buttons, title and header are positioned before anything is drawn into them.
        Call layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        Me.BackColor = backgroundcolour
        Me.labTitle.Text = alist.title
        ' Clamp the cursor into 0..count-1; an empty list leaves it at 0.
        If alist.curpos <= 0 Then ' cursor must be at leat zero
            alist.curpos = 0
        ElseIf alist.curpos >= alist.items.Count Then
            'or less than the number of  item in the list
            alist.curpos = alist.items.Count - 1
        End If
        'populate a variable for use later;
        initialcurpos = alist.curpos
        'This one routine populates a variable which we can then
        'look at every time we want to determine whether an item
        'is enabled or not.
        populate_itemenabled()
        ' Draw the header once now instead of waiting for the first tick.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
        keydownhappened = False

    End Sub
    ''' <summary>
    ''' Every item starts enabled. It is disabled only if its text starts with Chr(1), contains
    ''' Chr(2), and the part before the first Chr(2) contains "d". For example, Chr(1) &amp; "d"
    ''' &amp; Chr(2) &amp; "Name" is disabled, and "Name" alone stays enabled.
    ''' </summary>
    Public Sub populate_itemenabled()
        ' Sized to the item count; an empty list gives a zero-length array.
        ReDim itemenabled(alist.items.Count - 1)
        Dim itemcount As Integer
        Dim item As String
        Const disabledmark As String = "d"
        Dim parts() As String
        'as we cycle through the list, we add the item to the
        'itemenabled list as well.
        For itemcount = 0 To alist.items.Count - 1
            item = alist.items(itemcount).ToString
            itemenabled(itemcount) = True
            If item <> "" Then
                ' The substring is taken only after the empty-string check, so it has a first
                ' character to read.
                If item.Substring(0, 1) = Chr(1) Then
                    If item.Contains(Chr(2)) Then

                        parts = item.Split(Chr(2))
                        If parts(0).Contains(disabledmark) Then
                            itemenabled(itemcount) = False
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    Public Sub listactions()
        ' The header timer is paused while the result is set and the list is redrawn.
        timerUpdateHeader.Enabled = False
        ' A select on a disabled item sets no DialogResult, so the modal dialog stays open.
        If alist.action = classalist.actionresult.selected AndAlso itemenabled(alist.curpos) Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        ElseIf alist.action = classalist.actionresult.held Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        ElseIf alist.action = classalist.actionresult.quit Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
        ' Redraw only for actions other than quit and selected, so a held item is redrawn.
        If alist.action <> classalist.actionresult.quit And alist.action <> classalist.actionresult.selected Then
            Dim g As Graphics = Me.CreateGraphics
            alist.drawlist(g)
            g.Dispose()
        End If
        ' The header timer is restarted after every action.
        timerUpdateHeader.Enabled = True
    End Sub
    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged
        'Sub just makes sure that the title doesn't flow outside the box
        Dim g As Graphics = Me.CreateGraphics
        ' The title is passed to trimstring only when its measured width exceeds the label, with
        ' an ellipsis and a 2-pixel margin.
        If g.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            trimstring(g, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
        End If
        g.Dispose()
    End Sub
End Class
