' Runs a modal text-entry dialog driven by a numeric keypad, where each digit key cycles through a
' row of keyoptions, and also accepts typed characters, four soft keys and, optionally, an RFID
' card that fills in a user's name. Each keypad press puts a pending character at the end of
' txtValue and starts timerKeyTimeout; pressing the same digit again before it fires replaces that
' character with the next entry in the row, and the tick commits it. timerKeyHeld swaps the
' pending character for the row's column 12 entry when the key stays down. Results go back through
' the shared alphain record and DialogResult. All drawing goes into bmbuffer, which Load must
' create before updatescreen runs.
Imports System.Drawing.Drawing2D

Partial Public Class frmOBDAREX_AlphaEntry

    'allow for anyone who wants to set...
    Public keyoptions(,) As Byte = New Byte(9, 13) {{43, 36, 37, 42, 47, 35, 60, 61, 62, 95, 0, 0, 48, 0}, {32, 45, 63, 33, 46, 58, 59, 34, 39, 40, 41, 0, 49, 0}, {65, 66, 67, 0, 0, 0, 0, 0, 0, 0, 0, 0, 50, 0}, {68, 69, 70, 0, 0, 0, 0, 0, 0, 0, 0, 0, 51, 0}, {71, 72, 73, 0, 0, 0, 0, 0, 0, 0, 0, 0, 52, 0}, {74, 75, 76, 0, 0, 0, 0, 0, 0, 0, 0, 0, 53, 0}, {77, 78, 79, 0, 0, 0, 0, 0, 0, 0, 0, 0, 54, 0}, {80, 81, 82, 83, 0, 0, 0, 0, 0, 0, 0, 0, 55, 0}, {84, 85, 86, 0, 0, 0, 0, 0, 0, 0, 0, 0, 56, 0}, {87, 88, 89, 90, 0, 0, 0, 0, 0, 0, 0, 0, 57, 0}}
    ''' <summary>
    ''' Digit of the previous multi-tap key; 999 and 99 are values no digit 0 to 9 can equal, so the
    ''' next press always starts a new character.
    ''' </summary>
    Public lastkeydata As Integer
    ''' <summary>
    ''' Digit 0 to 9 of the key being cycled, used as the row of keyoptions.
    ''' </summary>
    Public currentkeydata As Integer
    ''' <summary>
    ''' Column of keyoptions holding the pending character; it always points at a non-zero entry, or
    ''' at column 12 after a held key.
    ''' </summary>
    Public keyindex As Byte
    ''' <summary>
    ''' True while txtValue still holds the pre-filled alphain.text; the first accepted key clears
    ''' the box and resets this flag.
    ''' </summary>
    Public defaulttext As Boolean

    'used for tracking whether or not a key has been pressed down
    Dim keydownvalue As Integer

    ''' <summary>
    ''' Header image redrawn in place by every timerUpdateHeader tick, then handed to
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Set by txtValue_KeyDown for keypad digits so menu_KeyPress discards the character the
    ''' TextBox would add, because the multi-tap code has already added its own.
    ''' </summary>
    Public nokeypress As Boolean
    Private WithEvents timerRFIDSymbolFlash As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Toggles between 0 and 1 and selects which of two 25-pixel frames drawRFIDSymbol copies.
    ''' </summary>
    Dim rfidflashingframe As Byte
    ''' <summary>
    ''' Off-screen bitmap the size of the form; updatescreen draws everything here, then copies it
    ''' to the screen in one call.
    ''' </summary>
    Dim bmbuffer As Bitmap

#Region "display a caption text item"

    ''' <summary>
    ''' Draws a small box above soft key B that shows "abc" or "ABC" for the current case.
    ''' </summary>
    Private Sub dispCaseIcon(ByRef g As Graphics)

        'alpha/numeric button(am pm)
        Dim tweakf As SizeF
        Dim alphanumericstring As String
        Dim alphanumerictextf As SizeF
        ' Height of one line of stdfont. The box starts h + 8 above soft key B and is h + 4 tall,
        ' so with h = 16 it spans Top - 24 to Top - 4 and leaves a 4-pixel gap above the key.
        tweakf = g.MeasureString("ty", stdfont)
        'draw the backing rectangle
        g.FillRectangle(New SolidBrush(COLOUR_PALETTE_FLINTGREY), picboxSoftB.Left - 1, _
                                                picboxSoftB.Top - tweakf.Height - 8, _
                                                picboxSoftB.Width + 2, tweakf.Height + 4)

        'draw the outline rectangle
        g.DrawLine(stdpen, picboxSoftB.Left - 1, picboxSoftB.Top - tweakf.Height - 8, _
        picboxSoftB.Left + picboxSoftB.Width, picboxSoftB.Top - tweakf.Height - 8)
        ' Only the top and both sides are drawn, so the box is open along its bottom edge.
        g.DrawLine(stdpen, picboxSoftB.Left - 1, picboxSoftB.Top - tweakf.Height - 8, _
            picboxSoftB.Left - 1, picboxSoftB.Top - 4)
        g.DrawLine(stdpen, picboxSoftB.Left + picboxSoftB.Width, picboxSoftB.Top - tweakf.Height - 8, _
        picboxSoftB.Left + picboxSoftB.Width, picboxSoftB.Top - 4)

        If alphain.lcase Then
            alphanumericstring = "abc"
        Else
            alphanumericstring = "ABC"
        End If
        alphanumerictextf = g.MeasureString(alphanumericstring, stdfont)

        ' For a 480-pixel screen width, 240 - 60 = 180, so the text is centred on x = 181.5.
        g.DrawString(alphanumericstring, stdfont, stdbrush, _
            (screenwidth / 2 - (screenwidth / 8) - (alphanumerictextf.Width / 2)) + 1.5, _
            screenheight - footerheight - 4 - tweakf.Height - 1)
    End Sub

    ''' <summary>
    ''' Draws a strip of the selectable characters for one key at the top right and highlights the
    ''' current one; key is a character code, so 48 is taken off to get the row.
    ''' </summary>
    Private Sub dispKeyOptions(ByVal key As Byte, ByVal keyindex As Byte, ByRef g As Graphics)
        Dim boxwidth As Integer = 20
        Dim currbrush As SolidBrush
        Dim boxheight As Integer
        Dim index As Integer
        Dim keycount As Integer
        Dim rwork As String
        Dim textf As SizeF
        Dim boxhorpos As Integer
        Dim boxvertpos As Integer
        Dim currpen As Pen
        Dim scb As SolidBrush
        Dim scc As Integer
        Dim sci As Integer

        Dim tweakf As SizeF
        Dim itemstring(13) As String
        Dim byteindex As Integer
        Dim indexloop As Integer

        byteindex = 0
        indexloop = 0
        ' Packs the row's non-zero entries into itemstring and finds sci, their compacted position
        ' for keyindex. For example, a row with entries in columns 0, 1, 2 and 12 gives four
        ' items, and keyindex 12 gives sci = 3.
        While indexloop < 13
            itemstring(byteindex) = Chr(keyoptions(key - 48, indexloop))
            If indexloop = keyindex Then sci = byteindex
            If alphain.lcase Then
                itemstring(byteindex) = itemstring(byteindex).ToLower
            End If
            byteindex = byteindex + 1
            indexloop = indexloop + 1
            ' The skip stops at column 12, so column 12 is always read and becomes the last item
            ' in the strip.
            While keyoptions(key - 48, indexloop) = 0 And indexloop < 12
                indexloop = indexloop + 1
            End While
        End While
        ' Number of cells in the strip.
        scc = byteindex

        boxhorpos = 476
        boxvertpos = headerheight + 2
        tweakf = g.MeasureString("yt", stdsmallfont)
        boxheight = tweakf.Height + 5
        currpen = New Pen(Color.Black)

        ' The strip's right edge is fixed at x = 478 and it grows leftward by 20 pixels per item;
        ' with 4 items the outline spans x = 396 to 478.
        g.DrawLine(currpen, boxhorpos - (scc * boxwidth), boxvertpos, boxhorpos + 2, boxvertpos)
        g.DrawLine(currpen, boxhorpos - (scc * boxwidth), boxvertpos + boxheight, boxhorpos + 2, boxvertpos + boxheight)
        g.DrawLine(currpen, boxhorpos - (scc * boxwidth), boxvertpos, boxhorpos - (scc * boxwidth), boxvertpos + boxheight)
        g.DrawLine(currpen, boxhorpos + 2, boxvertpos, boxhorpos + 2, boxvertpos + boxheight)

        scb = New SolidBrush(backgroundcolour)

        ' Cell i covers x = 476 - (scc - i) * 20 to 20 pixels further right. The selected cell is
        ' filled black and its character drawn in white.
        For index = 0 To scc - 1
            If index = sci Then
                g.FillRectangle(stdbrushblack, boxhorpos - ((scc - index) * boxwidth), boxvertpos, _
                boxwidth, boxheight)
                currbrush = stdbrushwhite
            Else
                currbrush = stdbrushblack
            End If


            tweakf = g.MeasureString(itemstring(index), stdfont)

            g.DrawString(itemstring(index), stdsmallfont, currbrush, _
            boxhorpos - ((scc - index) * boxwidth) + boxwidth / 2 - tweakf.Width / 2 + 2, boxvertpos + 3)
        Next
    End Sub
#End Region

    Private Sub frmOBDAREX_AlphaEntry_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

    End Sub

    ''' <summary>
    ''' Prepares the dialog from alphain. It sets up controls and fonts, resets multi-tap state and
    ''' starts the header timer and, if enabled, the RFID timers.
    ''' </summary>
    Private Sub frmOBDAREX_AlphaEntry_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim tweakf As SizeF
        keydownvalue = 0
        Dim g As Graphics
        g = Me.CreateGraphics
        ' Positions the standard soft keys, title and header, and measures the caption with the
        ' same Graphics before it is disposed.
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        tweakf = g.MeasureString(alphain.caption, stdfont)
        g.Dispose()

        Me.BackColor = backgroundcolour
        txtValue.Text = alphain.text
        txtValue.Font = stdfont
        txtValue.BackColor = backgroundcolour
        txtValue.ForeColor = Color.Black

        labCaption.Text = alphain.caption
        ' Switches to the narrow font when the caption would not fit within the label's width less
        ' 2 pixels.
        If tweakf.Width > labCaption.Width - 2 Then
            labCaption.Font = stdnarrowfont
        Else
            labCaption.Font = stdfont
        End If

        paneltxtValueBack.BackColor = txtValue.BackColor

        ' Must exist before any updatescreen call, including the one made from Paint.
        bmbuffer = New Bitmap(Me.Width, Me.Height)

        keyindex = 0
        ' Value no digit can match, so the first keypad press starts a new character.
        lastkeydata = 999

        timerRFIDSymbolFlash.Interval = 500
        ' The RFID symbol flashes every 500 ms, and only when RFID entry is allowed.
        timerRFIDSymbolFlash.Enabled = alphain.allowrfid

        ' Mono keeps the last DialogResult into the next ShowDialog, which would stop timerRFID.
        Me.DialogResult = Windows.Forms.DialogResult.None
        timerRFID.Enabled = alphain.allowrfid
        ' Calls rfidpurge and clears loggedinrfid before polling starts, so a flag from an earlier
        ' dialog does not carry over.
        If alphain.allowrfid Then
            rfidpurge()
            alphain.loggedinrfid = False
            rfidflashingframe = 0
        End If

        ' Draws the header at once rather than waiting for the first timer interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

        defaulttext = True
    End Sub

    ''' <summary>
    ''' Repaints by rebuilding the whole screen in bmbuffer.
    ''' </summary>
    Private Sub frmOBDAREX_AlphaEntry_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(backgroundcolour)
        updatescreen()
    End Sub

    ''' <summary>
    ''' Draws the frame, the box round the text, the key strip, the note, the case box and the RFID
    ''' symbol into bmbuffer, then copies the result to the form.
    ''' </summary>
    Sub updatescreen()
        Dim bms As Graphics

        bms = Graphics.FromImage(bmbuffer)
        bms.Clear(backgroundcolour)
        drawmenuframe(bms, True)

        'draw box round display
        Dim boxpen As New Pen(Color.Black)
        bms.DrawRectangle(boxpen, _
        paneltxtValueBack.Left - 3, paneltxtValueBack.Top - 3, _
        paneltxtValueBack.Width + 5, paneltxtValueBack.Height + 5)
        boxpen.Dispose()

        ' The timeout timer runs only while a multi-tap character is pending, so the option strip
        ' is visible only during that time.
        If timerKeyTimeout.Enabled Then
            dispKeyOptions(currentkeydata + 48, keyindex, bms)
        End If

        ' Shows an optional note beneath a localized label, with a rule from the end of the label
        ' to x = 460. The note wraps inside a 396 by 22 rectangle.
        If Not alphain.note = "" Then
            Dim f As Font
            Dim tf As SizeF
            Dim currw As String
            Dim reclen As Integer

            f = New Font(stdfontface, 12, FontStyle.Regular)
            bms.DrawString(lang.names(126), f, stdbrushblack, 24, 177)
            tf = bms.MeasureString(lang.names(126), f)
            bms.DrawLine(stdpen, 32 + tf.Width, 188, 460, 188)
            bms.DrawString(alphain.note, f, stdbrushblack, New Rectangle(46, 199, 396, 22))
            f.Dispose()
        End If

        If alphain.allowcase Then
            dispCaseIcon(bms)
        End If
        If alphain.allowrfid Then
            drawRFIDSymbol(bms)
        End If
        ' Copies the finished buffer to the form in one draw call.
        Dim bmTB As Graphics
        bmTB = Me.CreateGraphics
        bmTB.DrawImage(bmbuffer, 0, 0)
        bmTB.Dispose()
        'don't forget to dispose it!
        bms.Dispose()
    End Sub

    ''' <summary>
    ''' Handles keypad digits 0 to 9 (key codes &amp;H60 to &amp;H69) as multi-tap input. Any other
    ''' key clears nokeypress so menu_KeyPress filters it normally.
    ''' </summary>
    Private Sub txtValue_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtValue.KeyDown
        Dim resetkeyindex As Boolean

        'check if keyboard timout was enabled (to prevent invalid resetkeyindex input)
        Dim timeoutenabled As Boolean
        ' Captured before both timers are stopped, because it shows whether a character was still
        ' pending when this key arrived.
        timeoutenabled = timerKeyTimeout.Enabled

        timerKeyTimeout.Enabled = False
        timerKeyHeld.Enabled = False
        If e.KeyCode >= &H60 And e.KeyCode <= &H69 Then
            currentkeydata = e.KeyValue - 96
            ' Same digit pressed again: move to the next non-zero column, wrapping from 12 to 0. A
            ' row with entries in columns 0, 1, 2 and 12 cycles 0, 1, 2, 12, 0.
            If currentkeydata = lastkeydata Then
                'skip cycles without data
                Do
                    keyindex = keyindex + 1
                    If keyindex = 13 Then keyindex = 0
                Loop While keyoptions(currentkeydata, keyindex) = 0
            Else
                keyindex = 0
                resetkeyindex = True
            End If

            ' Drops the last character when it is the pending one being cycled, or when the text
            ' is already at maxtextlen. For example, at 8 of 8 characters a new digit replaces the
            ' last character, so the length stays at 8.
            If (timeoutenabled And Not resetkeyindex) Or txtValue.Text.Length = alphain.maxtextlen Then
                If Not txtValue.Text = "" Then txtValue.Text = txtValue.Text.Substring(0, txtValue.Text.Length - 1)
            End If

            ' The first keypad character clears the pre-filled text and restores the normal
            ' colours.
            If defaulttext Then
                txtValue.BackColor = backgroundcolour
                txtValue.ForeColor = Color.Black
                paneltxtValueBack.BackColor = txtValue.BackColor
                txtValue.Text = ""
                defaulttext = False
            End If

            Dim fr As String
            fr = Chr(keyoptions(currentkeydata, keyindex))
            If alphain.lcase Then
                txtValue.Text = txtValue.Text & fr.ToLower
            Else
                txtValue.Text = txtValue.Text & fr
            End If


            ' Leaves the caret just before the pending character; the timeout tick moves it to the
            ' end once the character is committed.
            txtValue.SelectionStart = txtValue.Text.Length - 1
            timerKeyTimeout.Enabled = True
            timerKeyHeld.Enabled = True
            updatescreen()
            nokeypress = True

            ' Remembered so a repeat of this digit within the timeout cycles instead of appending.
            lastkeydata = e.KeyValue - 96

        Else
            nokeypress = False
        End If
    End Sub

    ''' <summary>
    ''' Commits the pending character: stopping the timer hides the strip, and resetting keyindex
    ''' and lastkeydata makes the next press start a new character.
    ''' </summary>
    Private Sub timerKeyTimeout_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerKeyTimeout.Tick
        timerKeyTimeout.Enabled = False
        updatescreen()

        'update caret
        txtValue.SelectionStart = txtValue.Text.Length
        keyindex = 0
        lastkeydata = 99
    End Sub

    ''' <summary>
    ''' Fires only if the key is still down, because txtValue_KeyUp stops this timer. It replaces
    ''' the pending character with the row's column 12 entry, and no lowercase conversion is applied
    ''' here.
    ''' </summary>
    Private Sub timerKeyHeld_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerKeyHeld.Tick
        timerKeyHeld.Enabled = False


        keyindex = 12
        txtValue.Text = txtValue.Text.Substring(0, txtValue.Text.Length - 1)
        txtValue.Text = txtValue.Text & Chr(keyoptions(currentkeydata, keyindex))
        txtValue.SelectionStart = txtValue.Text.Length - 1
        updatescreen()
    End Sub

    Private Sub txtValue_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtValue.KeyUp
        If timerKeyHeld.Enabled Then timerKeyHeld.Enabled = False
    End Sub

    ''' <summary>
    ''' Filters characters that are not from the keypad: upper and lower case letters pass because
    ''' the check is made on the upper-case form. Characters outside the list, including backspace,
    ''' are discarded, and the length limit is ignored while the default text is about to be
    ''' cleared.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Dim allowable As String
        allowable = "ABCDEFGHIJKLMNOPQRSTUVWXYZ.,#!'£$%^&*()[]+-/0123456789 "
        If nokeypress Then
            e.Handled = True
        Else
            If Not allowable.IndexOf(UCase(e.KeyChar)) > -1 Then e.Handled = True
            If txtValue.Text.Length >= alphain.maxtextlen And Not defaulttext Then e.Handled = True

            If Not e.Handled And defaulttext Then
                txtValue.BackColor = backgroundcolour
                txtValue.ForeColor = Color.Black
                paneltxtValueBack.BackColor = txtValue.BackColor
                txtValue.Text = ""
                defaulttext = False
            End If
        End If
    End Sub

    'used to monitor if a key has been pressed down
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Remembered so menu_KeyUp acts only on the release of the same key that was pressed here.
        keydownvalue = e.KeyValue

        Dim ev As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' Pressing a mapped key only shows the soft key's pressed colour; its action runs on
        ' key-up.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, ev)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, ev)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, ev)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, ev)
            Case Keys.Left, Keys.Right
                e.Handled = True
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If keydownvalue = e.KeyValue Then
            Dim ev As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, ev)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, ev)
                ' Backspace has no key-down mapping, so it deletes through soft key C's mouse-up
                ' without the pressed colour appearing.
                Case Keys.F3, Keys.Down, Keys.Back
                    picboxSoftC_MouseUp(sender, ev)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, ev)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Cancels: marks alphain as quit, stops the polling timers and closes the dialog by setting
    ''' DialogResult.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        alphain.action = alphainaction.quit
        timerRFID.Enabled = False
        timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Toggles case when allowed. It also ends any pending multi-tap character, which keeps the
    ''' case it was typed in.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If alphain.allowcase Then
            If alphain.lcase Then
                alphain.lcase = False
            Else
                alphain.lcase = True
            End If
        End If
        If Not txtValue.Text = "" Then txtValue.SelectionStart = txtValue.Text.Length

        lastkeydata = 999
        keyindex = 0
        timerKeyTimeout.Enabled = False

        updatescreen()
    End Sub

    ''' <summary>
    ''' Deletes. Text still highlighted in black (set in GotFocus) is cleared completely; otherwise
    ''' only the last character is removed. Any pending multi-tap character is committed first.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        timerKeyTimeout.Enabled = False
        updatescreen()

        If Not txtValue.Text = "" Then
            If txtValue.BackColor = Color.Black Then
                txtValue.BackColor = backgroundcolour
                txtValue.ForeColor = Color.Black
                paneltxtValueBack.BackColor = txtValue.BackColor
                txtValue.Text = ""
            Else
                txtValue.Text = txtValue.Text.Substring(0, txtValue.Text.Length - 1)
                txtValue.SelectionStart = txtValue.Text.Length
            End If
            keyindex = 0
            lastkeydata = 999
        End If


    End Sub

    ''' <summary>
    ''' Accepts the text unless it is empty when alphain.allownull is false, or consists only of
    ''' spaces; for example, "   " equals StrDup(3, " ") and is rejected.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim okay As Boolean
        Dim spacestring As String

        okay = True
        If txtValue.Text = "" Then
            If Not alphain.allownull Then okay = False
        Else

            spacestring = StrDup(txtValue.Text.Length, " ")
            If txtValue.Text = spacestring Then
                okay = False
            End If
        End If

        If okay Then
            alphain.text = txtValue.Text
            alphain.action = alphainaction.enter
            timerRFID.Enabled = False
            timerUpdateHeader.Enabled = False
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            ' On rejection the dialog stays open with multi-tap state reset.
            keyindex = 0
            lastkeydata = 999
            timerKeyTimeout.Enabled = False
            updatescreen()
        End If
    End Sub


#Region "Softkey handlers"
    'softkey a
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        Dim t As String

        t = lang.keyrefs(1)

        drawbutton(t, e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    'softkey b
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN

    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        Dim t As String
        If alphain.allowcase Then
            t = lang.keyrefs(14)
            drawbutton(t, e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub

    'softkey c
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        Dim t As String
        t = lang.keyrefs(15)
        drawbutton(t, e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    'softkey d
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(10), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

#End Region

    ''' <summary>
    ''' Redraws the header with the dialog title on each tick; Load also calls it directly.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, alphain.title)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Shows pre-filled text in inverse colours to mark it as replaceable; picboxSoftC_Click tests
    ''' for this black background.
    ''' </summary>
    Private Sub frmOBDAREX_AlphaEntry_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        labTitle.Text = alphain.title

        If Not alphain.text = "" Then
            txtValue.BackColor = Color.Black
            txtValue.ForeColor = Color.White
        Else
            txtValue.BackColor = backgroundcolour
            txtValue.ForeColor = Color.Black
        End If
        txtValue.SelectionStart = txtValue.Text.Length
        paneltxtValueBack.BackColor = txtValue.BackColor
    End Sub

    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged
        Dim g As Graphics
        g = Me.CreateGraphics
        ' Titles wider than the label are cut down by trimstring to fit within the label's width
        ' less 2 pixels, ending with "...".
        If g.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            trimstring(g, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
        End If
        g.Dispose()
    End Sub


    Private Sub labTitle_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.ParentChanged

    End Sub
    Private Sub txtValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.TextChanged


    End Sub

    ''' <summary>
    ''' Polls the reader. The timer is stopped while a read is handled and re-enabled only if no
    ''' user matched, so polling ends once the dialog has closed with OK.
    ''' </summary>
    Private Sub timerRFID_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerRFID.Tick
        timerRFID.Enabled = False
        Dim cardnumber As String

        If RFID_Status() <> 0 Then
            Dim rfidcard(15) As Byte
            ' Reads into a 16-byte buffer; bytes 1 to 12 form the card string, and its first 10
            ' characters are compared with each member's tagid.
            RFID_Read(17, rfidcard)
            cardnumber = convertarrayofbytestostring(rfidcard, 1, 12)

            Dim c As Integer
            ' The loop does not stop at a match, so if several members share a tag the last one
            ' wins.
            For c = 0 To users.member.Count - 1
                If users.member(c).tagid = cardnumber.Substring(0, 10) Then
                    users.loggedin = c
                    alphain.text = users.member(users.loggedin).name
                    alphain.loggedinrfid = True
                    alphain.action = alphainaction.enter
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                End If
            Next
        End If
        If Not Me.DialogResult = Windows.Forms.DialogResult.OK Then timerRFID.Enabled = True
    End Sub

#Region "rfid symbol drawing"
    Private Sub timerRFIDSymbolFlash_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerRFIDSymbolFlash.Tick
        Dim g As Graphics
        ' XOR with 1 switches the frame between 0 and 1 every tick.
        rfidflashingframe = rfidflashingframe Xor 1

        ' Draws straight onto the form so only the symbol changes, without rebuilding the whole
        ' buffer.
        g = Me.CreateGraphics
        drawRFIDSymbol(g)
        g.Dispose()
    End Sub

    Private Sub drawRFIDSymbol(ByRef g As Graphics)
        Dim dstr As Rectangle
        Dim sstr As Rectangle


        ' Frame 0 copies from x = 25 and frame 1 from x = 50 of the sprite sheet, into a 25 by 17
        ' area at (28, 57).
        sstr = New Rectangle((1 + rfidflashingframe) * 25, 51, 25, 17)
        dstr = New Rectangle(28, 57, 25, 17)

        Using symbols As Bitmap = My.Resources.bm_RFIDsymbolsSmall
            g.DrawImage(symbols, dstr, sstr, GraphicsUnit.Pixel)
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Stops all five timers so none can fire after the dialog has closed.
    ''' </summary>
    Private Sub frmOBDAREX_AlphaEntry_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerKeyHeld.Enabled = False
        timerKeyTimeout.Enabled = False
        timerRFID.Enabled = False
        timerRFIDSymbolFlash.Enabled = False
        timerUpdateHeader.Enabled = False
    End Sub
End Class
