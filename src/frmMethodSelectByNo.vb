' Lets the user pick a method by typing its one-based number among the visible methods. Typed text
' is checked in txtMethodNumber_TextChanged, which shows the method name and enables soft key D
' only for a valid number. Hardware keys F1–F4, Escape, Up, Down and Enter are routed onto the
' soft key MouseDown/MouseUp handlers, and timerKeydown turns a held D into a long click. The
' choice goes back through alist.action, alist.curpos and DialogResult, after stoptimers has
' halted both timers.
Imports System.Drawing.Drawing2D


Public Class frmMethodSelectByNo


    ''' <summary>
    ''' Redrawn on every timerUpdateHeader tick and then assigned to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Set by each soft key MouseDown and read by timerKeydown_Tick to detect a long press of D;
    ''' setuptext resets it to ChrW(0).
    ''' </summary>
    Dim softKeyDown As Char
    Dim lastkeydown As Char

    'used to store what softkey buttons are shown (displayed true or false)

    Dim picboxSoftD_Tag As String = ""


    'used to handle long key presses
    Public buttonheld As Boolean

    ''' <summary>
    ''' Prefills the box with the current selection as a visible number: selected minus hidenom*2
    ''' plus 1, so selected 5 with hidenom 1 shows 4.
    ''' </summary>
    Private Sub frmMethodSelectByNo_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus

        'update the textbox with the current selected method
        txtMethodNumber.Text = (methods.selected - (methods.hidenom * 2) + 1).ToString

        'move the select option to the end
        txtMethodNumber.SelectionStart = txtMethodNumber.Text.Length

        ' A black panel marks the prefilled, not yet edited state; the first keypress or soft key
        ' B tests this colour and clears the box.
        paneltxtMethodNumber.BackColor = Color.Black
        txtMethodNumber.BackColor = Color.Black
        txtMethodNumber.ForeColor = Color.White

    End Sub

    ''' <summary>
    ''' Lays out the soft keys and header, then sets captions and fonts from the language tables.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim g As Graphics
        g = Me.CreateGraphics

        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)

        ' This Graphics is only needed for layout, so it is released at once.
        g.Dispose()

        Me.BackColor = backgroundcolour

        labMethodNameCaption.Text = lang.dialogs(81)
        labMethodNameCaption.Font = stdfont

        labMethodNumberCaption.Text = lang.dialogs(80)

        labMethodNumberCaption.Font = stdfont

        labMethodName.Font = stdfont
        txtMethodNumber.Font = stdfont

        If instrument.cfrenabled Then
            redrawHeaderUserLoggedIn(headerinfographic)
        End If

        ' Runs one header tick at once so the header is drawn before the timer first fires.
        setuptext(True)
        timerUpdateHeader_Tick(sender, e)

        timerUpdateHeader.Enabled = True

    End Sub


    Sub menuupdate()



    End Sub

    ''' <summary>
    ''' Clears the entry and method name and resets the soft key state.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        labTitle.Font = stdfont
        labMethodName.Font = stdfont
        txtMethodNumber.Font = stdfont

        labTitle.Text = lang.dialogs(79)

        txtMethodNumber.Text = ""
        labMethodName.Text = ""

        ' Prevents a stale "D" from making a later timerKeydown tick fire a long click.
        softKeyDown = ChrW(0)
        menuupdate()

    End Sub
    ''' <summary>
    ''' Maps each hardware key onto a soft key by calling its MouseDown with a synthetic left-button
    ''' event; Left and Right are marked handled with no action.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Dim EB As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case System.Windows.Forms.Keys.F1, System.Windows.Forms.Keys.Escape
                picboxSoftA_MouseDown(sender, EB)
            Case System.Windows.Forms.Keys.F2, System.Windows.Forms.Keys.Up
                picboxSoftB_MouseDown(sender, EB)
            Case System.Windows.Forms.Keys.F3, System.Windows.Forms.Keys.Down

                picboxSoftC_MouseDown(sender, EB)
            Case System.Windows.Forms.Keys.F4, System.Windows.Forms.Keys.Enter

                picboxSoftD_MouseDown(sender, EB)
            Case System.Windows.Forms.Keys.Left
                e.Handled = True
            Case System.Windows.Forms.Keys.Right
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' Completes the press through the matching MouseUp, which runs the click action; when
    ''' buttonheld is set, the release is consumed and the flag cleared instead.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim EB As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        If buttonheld = False Then
            Select Case e.KeyCode
                Case System.Windows.Forms.Keys.F1, System.Windows.Forms.Keys.Escape
                    picboxSoftA_MouseUp(sender, EB)
                Case System.Windows.Forms.Keys.F2, System.Windows.Forms.Keys.Up
                    picboxSoftB_MouseUp(sender, EB)
                Case System.Windows.Forms.Keys.F3, System.Windows.Forms.Keys.Down

                    picboxSoftC_MouseUp(sender, EB)
                Case System.Windows.Forms.Keys.F4, System.Windows.Forms.Keys.Enter

                    picboxSoftD_MouseUp(sender, EB)
            End Select
        Else
            buttonheld = False
        End If
    End Sub
    ''' <summary>
    ''' Soft key A cancels: it sets the quit action, stops the timers and returns Cancel.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        alist.action = classalist.actionresult.quit

        'story's quit app hence cancel
        stoptimers()


        Me.DialogResult = Windows.Forms.DialogResult.Cancel

    End Sub
    ''' <summary>
    ''' Clearing the text raises TextChanged, which hides D and shows the not-found message; the
    ''' colour switch leaves the prefilled state.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'story says if you press B then select method by number display is blanked (see frmMethodsSelectByNo)
        txtMethodNumber.Text = ""
        If paneltxtMethodNumber.BackColor = Color.Black Then
            paneltxtMethodNumber.BackColor = Me.BackColor
            txtMethodNumber.BackColor = Me.BackColor
            txtMethodNumber.ForeColor = Color.Black
        End If
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    ''' <summary>
    ''' Accepts only when TextChanged has set the tag, so the text is a valid number. curpos is the
    ''' zero-based visible index ("3" gives 2), without the hidenom*2 offset that TextChanged adds
    ''' when looking up the name.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If picboxSoftD_Tag <> "" Then

            alist.action = classalist.actionresult.selected
            alist.curpos = Convert.ToByte(txtMethodNumber.Text) - 1
            stoptimers()


            Me.DialogResult = Windows.Forms.DialogResult.OK

        End If
    End Sub
    ''' <summary>
    ''' Same checks and position as a normal D press, but the action is held.
    ''' </summary>
    Private Sub picboxSoftD_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If picboxSoftD_Tag <> "" Then

            alist.action = classalist.actionresult.held
            alist.curpos = Convert.ToByte(txtMethodNumber.Text) - 1
            stoptimers()

            Me.DialogResult = Windows.Forms.DialogResult.OK

        End If

    End Sub

    ''' <summary>
    ''' The key-down timer is not stopped on release; its tick acts only when softKeyDown is D.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"c
        timerKeydown.Enabled = True
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
        softKeyDown = "B"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(9), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
        softKeyDown = "C"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Nothing is drawn, so C shows no label, and its click does nothing.
    ''' </summary>
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
        softKeyDown = "D"c
        timerKeydown.Enabled = True

    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    ''' <summary>
    ''' D shows its label only while the entry is valid; TextChanged refreshes it after each edit.
    ''' </summary>
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        If picboxSoftD_Tag <> "" Then
            drawbutton(lang.keyrefs(10), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
        End If
    End Sub


    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap

    End Sub
    ''' <summary>
    ''' The border is drawn 3 pixels outside the entry panel on every side.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)


        e.Graphics.DrawRectangle(stdpen, paneltxtMethodNumber.Left - 3, paneltxtMethodNumber.Top - 3, paneltxtMethodNumber.Width + 5, paneltxtMethodNumber.Height + 5)


    End Sub


    ''' <summary>
    ''' Runs before the typed character is inserted, so in the prefilled state the old text is
    ''' removed and the new character becomes the first one.
    ''' </summary>
    Private Sub txtMethodNumber_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtMethodNumber.KeyPress

        'if it is the first entry then blank out the textbox
        If paneltxtMethodNumber.BackColor = Color.Black Then

            paneltxtMethodNumber.BackColor = Me.BackColor
            txtMethodNumber.BackColor = Me.BackColor
            txtMethodNumber.ForeColor = Color.Black
            txtMethodNumber.Text = ""
            labMethodName.Font = stdfont

        End If
    End Sub

    ''' <summary>
    ''' The tag is cleared first, so any path that does not validate leaves D disabled. Text of five
    ''' or more characters changes nothing else, and the name label keeps its old text.
    ''' </summary>
    Private Sub txtMethodNumber_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMethodNumber.TextChanged

        picboxSoftD_Tag = ""

        If txtMethodNumber.Text <> "" Then
            If txtMethodNumber.Text.Length < 5 Then
                ' Valid range is 1 to count minus hidenom*2, and item index is number minus 1 plus
                ' hidenom*2. With 10 items and hidenom 1, valid numbers are 1 to 8, and "3" shows
                ' items(4).
                If (Convert.ToInt16(txtMethodNumber.Text) > 0) And (Convert.ToInt16(txtMethodNumber.Text) <= (methods.items.Count - (methods.hidenom * 2))) Then
                    labMethodName.Text = methods.items(Convert.ToByte(txtMethodNumber.Text) - 1 + (methods.hidenom * 2)).name

                    ' choose which font

                    If labMethodName.Text.Length > 14 Then
                        labMethodName.Font = stdnarrowfont
                    Else
                        labMethodName.Font = stdfont
                    End If

                    picboxSoftD_Tag = lang.keyrefs(10)
                Else

                    labMethodName.Font = stdfont
                    labMethodName.Text = lang.dialogs(82)
                End If

            End If
        Else

            labMethodName.Font = stdfont
            labMethodName.Text = lang.dialogs(82)
        End If
        ' Repaints D so its label matches the new tag.
        picboxSoftD.Refresh()


    End Sub

    ''' <summary>
    ''' One-shot: the timer disables itself, and only a D still recorded as pressed becomes a long
    ''' click.
    ''' </summary>
    Private Sub timerKeydown_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerKeydown.Tick
        timerKeydown.Enabled = False
        If softKeyDown = "D" Then
            picboxSoftD_LongClick(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Stops a long click or header redraw from running after the dialog result is set.
    ''' </summary>
    Private Sub stoptimers()
        timerKeydown.Enabled = False

        timerUpdateHeader.Enabled = False

    End Sub

    ''' <summary>
    ''' Passes only digits, Backspace and Escape to the text box; Enter is consumed here, and any
    ''' other character is suppressed.
    ''' </summary>
    Private Sub frmMethodSelectByNo_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Dim validchars As String = "0123456789" + Chr(8) + Chr(27) + Chr(13)
        If e.KeyChar = Chr(13) Then

            e.Handled = True
        ElseIf Not validchars.Contains(e.KeyChar) Then

            e.Handled = True
        End If
    End Sub
End Class
