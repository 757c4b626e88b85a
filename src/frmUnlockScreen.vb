''' <summary>
''' Shows a screen where the user types a 14-digit key code to clear the instrument's startup lock.
''' On load it lays out the standard soft buttons and header, then builds the expected code by
''' XOR-ing each of the first seven serial-number characters with the matching secretstring
''' character. Digits are typed one per box: keypresshander appends each one to enteredcode and
''' moves focus forward. On the last box it compares enteredcode with unlockstring. A match clears
''' config.service.startuplock, saves it and closes the form with DialogResult 1. A mismatch resets
''' every box through picboxSoftD_Click, which the Delete soft button, F4 and Back also reach.
''' </summary>
Public Class frmUnlockScreen

    ''' <summary>
    ''' Reused on every timer tick, so the header is redrawn into the same bitmap rather than
    ''' allocating a new one each time.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight) 'bitmap for the header

    ''' <summary>
    ''' Holds the digits in the order they were accepted by keypresshander, not the text of the
    ''' boxes; it is cleared only by picboxSoftD_Click.
    ''' </summary>
    Dim enteredcode As String = ""
    Dim secretstring As String = "CHANGEME"
    ''' <summary>
    ''' Filled once in Load as seven two-digit groups and compared whole against enteredcode on the
    ''' last box.
    ''' </summary>
    Dim unlockstring As String = ""
    Public buttonheld As Boolean

#Region "screen load"
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        'lay out page
        Dim g As Graphics = Me.CreateGraphics
        ' The Graphics object is only needed while layoutstdobjects measures and positions, so it
        ' is disposed immediately afterwards.
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()

        'set the background colour :
        Me.BackColor = backgroundcolour

        'fill the instrument details
        labSerialNo.Text = "Serial No: " & instrument.serialno

        'set back colour of all text boxes
        txtUnlock00.BackColor = backgroundcolour
        txtUnlock01.BackColor = backgroundcolour
        txtUnlock02.BackColor = backgroundcolour
        txtUnlock03.BackColor = backgroundcolour
        txtUnlock04.BackColor = backgroundcolour
        txtUnlock05.BackColor = backgroundcolour
        txtUnlock06.BackColor = backgroundcolour
        txtUnlock07.BackColor = backgroundcolour
        txtUnlock08.BackColor = backgroundcolour
        txtUnlock09.BackColor = backgroundcolour
        txtUnlock10.BackColor = backgroundcolour
        txtUnlock11.BackColor = backgroundcolour
        txtUnlock12.BackColor = backgroundcolour
        txtUnlock13.BackColor = backgroundcolour

        'prepare the disable code
        For i = 0 To 6
            ' The serial number must have at least seven characters, or Substring throws and the
            ' form fails to load.
            Dim sn As Integer = Asc(instrument.serialno.Substring(i, 1))
            Dim ss As Integer = Asc(secretstring.Substring(i, 1))
            ' For example, serial character "A" (65) XOR secret character "B" (66) gives 3, which
            ' ToString("00") appends as "03".
            Dim letter As Integer = sn Xor ss
            unlockstring += letter.ToString("00")
        Next

        'update the header
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub
#End Region

#Region "update main screen"
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
#End Region

    Private Sub keypresshander(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtUnlock13.KeyPress, txtUnlock12.KeyPress, txtUnlock11.KeyPress, txtUnlock10.KeyPress, txtUnlock09.KeyPress, txtUnlock08.KeyPress, txtUnlock07.KeyPress, txtUnlock06.KeyPress, txtUnlock05.KeyPress, txtUnlock04.KeyPress, txtUnlock03.KeyPress, txtUnlock02.KeyPress, txtUnlock01.KeyPress, txtUnlock00.KeyPress

        ' Only these ten digits are accepted; every other character, including backspace, is
        ' swallowed below.
        Dim useablecharacters = "0123456789"

        If useablecharacters.Contains(e.KeyChar) = False Then
            ' Marking the key handled stops the character from appearing in the box, and it is not
            ' added to enteredcode.
            e.Handled = True
            Exit Sub
        End If

        enteredcode += e.KeyChar

        ' Each box hands focus to the next one, so the code is entered left to right without the
        ' user moving between boxes.
        If sender.Equals(txtUnlock00) Then
            txtUnlock01.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock01) Then
            txtUnlock02.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock02) Then
            txtUnlock03.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock03) Then
            txtUnlock04.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock04) Then
            txtUnlock05.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock05) Then
            txtUnlock06.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock06) Then
            txtUnlock07.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock07) Then
            txtUnlock08.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock08) Then
            txtUnlock09.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock09) Then
            txtUnlock10.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock10) Then
            txtUnlock11.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock11) Then
            txtUnlock12.Focus()
            Exit Sub
        End If
        If sender.Equals(txtUnlock12) Then
            txtUnlock13.Focus()
            Exit Sub
        End If
        ' Reaching the last box means a digit has just been added, and the check runs against
        ' whatever enteredcode holds at that moment.
        If sender.Equals(txtUnlock13) Then
            'check if code is correct :
            If enteredcode = unlockstring Then
                'if so unlock :
                msgpopup.showdialog(lang.dialogs(9), "The key code is correct, the instrument is unlocked.", ",,,OK", 2, False, False, False, False, False)
                Me.Refresh()
                ' Clearing the lock and saving it makes the unlock persist; DialogResult 1 then
                ' ends the modal dialog.
                config.service.startuplock = 0
                config.service.save(False)
                Me.DialogResult = 1
            Else
                'if the code is wrong delete it.
                e.Handled = True
                msgpopup.showdialog(lang.dialogs(9), "The key code is incorrect.", ",,,OK", 3, False, False, False, False, False)
                ' Resets every box to "_", empties enteredcode and returns focus to the first box
                ' for a fresh attempt.
                picboxSoftD_Click(sender, e)
            End If
            Exit Sub
        End If

    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A synthetic left-button event with zero coordinates lets the keyboard reuse the
        ' soft-button mouse handlers.
        Dim mouse = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' F1 to F4 map to soft buttons A to D, with Escape, Up, Down and Back as alternatives; key
        ' down only changes the button colour.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, mouse)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, mouse)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, mouse)
            Case Keys.F4, Keys.Back
                picboxSoftD_MouseDown(sender, mouse)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim mouse = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' The click action fires on key release. When buttonheld is set, that release only clears
        ' the flag and fires nothing.
        If Not buttonheld Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, mouse)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, mouse)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, mouse)
                Case Keys.F4, Keys.Back
                    picboxSoftD_MouseUp(sender, mouse)
            End Select
        Else
            buttonheld = False
        End If
    End Sub
#Region "picbox soft buttons"

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' The underscore shows each empty digit position.
        txtUnlock00.Text = "_"
        txtUnlock01.Text = "_"
        txtUnlock02.Text = "_"
        txtUnlock03.Text = "_"
        txtUnlock04.Text = "_"
        txtUnlock05.Text = "_"
        txtUnlock06.Text = "_"
        txtUnlock07.Text = "_"
        txtUnlock08.Text = "_"
        txtUnlock09.Text = "_"
        txtUnlock10.Text = "_"
        txtUnlock11.Text = "_"
        txtUnlock12.Text = "_"
        txtUnlock13.Text = "_"
        enteredcode = ""
        ' Focus returns to the first box so the next digit starts a new code at position 00.
        txtUnlock00.Focus()

    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        ' The down colour gives press feedback; the action itself runs on MouseUp.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' The click runs from MouseUp so that the keyboard path in menu_KeyUp triggers it the same
        ' way.
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftA.Paint
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub


    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftC.Paint
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub


    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        ' Release restores the up colour and then runs the delete reset.
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        ' Labels soft button D as "Delete", the only labelled soft button on this screen.
        drawbutton("Delete", e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
#End Region

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        'paint back ground bitmap
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub
End Class
