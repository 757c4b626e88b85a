Imports System.Globalization

''' <summary>
''' Number entry for numin: shows numin.value formatted by numin.dform (bits 4-7 decimals, bits
''' 0-2 integer digits; no integer digits = free format) and lets the user type digits, and a
''' sign, decimal point, exponent and exponent sign only as the states minst..maxst allow. D or
''' Enter writes numin.value and action entered (OK), A or Esc sets action quit (Cancel).
''' </summary>
Public Class frmOBDAREX_NumericalEntry
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Lets the user type one number for the shared numin object and, on D or Enter, writes it back
    ''' with how the form closed. Load reads numin's title, caption, note, state range, value and
    ''' dform, and shows the value inverted until the first key. Typed characters go through
    ''' KeyPress, addchar and settext, so every edit is filtered by the allowed states and decimals.
    ''' Hardware keys are turned into soft key presses: KeyDown and KeyUp call the MouseDown and
    ''' MouseUp handlers, and timerKeydown being enabled marks a press in progress, so a down and up
    ''' pair gives one Click.
    ''' </summary>
    Private minst As classnumin.states
    Private maxst As classnumin.states
    ''' <summary>
    ''' True until the first key: the shown value is then replaced rather than extended.
    ''' </summary>
    Private untouched As Boolean
    ''' <summary>
    ''' One bitmap is drawn into on every header tick and reused rather than recreated.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)
    Friend softKeyDown As Char

#Region " Initialisation "
    Private Sub frmOBDAREX_NumericalEntry_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim filefont As Font = New Font(stdfontface, 12, FontStyle.Regular)
        Dim g As Graphics = Me.CreateGraphics
        ' The four soft keys, the title and the header box are placed with the help of a temporary
        ' Graphics, which is disposed straight after.
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        Me.BackColor = backgroundcolour
        labTitle.Text = numin.title
        labTitle.Font = stdfont
        labCaption.Text = numin.caption
        labCaption.Font = stdfont
        labNote.Text = numin.note
        labNote.Font = filefont
        ' The note caption and PictureBox1 are shown only when there is a note, so an empty note
        ' leaves no empty frame.
        labNoteCaption.Visible = (numin.note <> "")
        labNoteCaption.Text = lang.names(126)
        labNoteCaption.Font = filefont
        PictureBox1.Visible = (numin.note <> "")
        ' The state range must be set before any key reaches addchar, because allowed reads minst
        ' and maxst.
        setstates(numin.minst, numin.maxst)
        txtValue.Font = stdfont
        txtValue.Text = formatvalue(numin.value, numin.dform)
        ' Black background and white text mark the shown value as untouched; settext restores the
        ' normal colours on the first edit.
        untouched = True
        txtValue.BackColor = Color.Black : txtValue.ForeColor = Color.White : paneltxtValue.BackColor = Color.Black
        txtValue.Focus()
        txtValue.SelectionStart = txtValue.Text.Length
        ' One tick is run at once so the header is drawn before the timer first fires.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' The modes passed as both minst and maxst are widened to the range of states they stand for.
    ''' </summary>
    Public Sub setstates(ByVal _minst As classnumin.states, ByVal _maxst As classnumin.states)
        minst = _minst : maxst = _maxst
        ' A single mode may be passed as the minimum; it is then replaced by the span of states it
        ' stands for.
        If _minst = classnumin.states.scientificnotation Then
            minst = classnumin.states.negative : maxst = classnumin.states.negativeexp
        ElseIf _minst = classnumin.states.dd Then
            minst = classnumin.states.negative : maxst = classnumin.states.decimalpoint
        End If
    End Sub

    Private Function allowed(ByVal st As classnumin.states) As Boolean
        ' The test uses the declared order of classnumin.states, so the states between minst and
        ' maxst are all allowed and the enum order must not change.
        Return minst <= st And st <= maxst
    End Function

    Public Shared Function formatvalue(ByVal value As Double, ByVal dform As Integer) As String
        ' With no integer digits in dform, the value is shown in free invariant format, e.g. 0.5
        ' shows as "0.5" whatever its decimals bits say.
        If (dform And 7) = 0 Then Return value.ToString(CultureInfo.InvariantCulture)
        Return value.ToString(dformToStringFormat(dform), CultureInfo.InvariantCulture)
    End Function
#End Region
#Region " Entry "
    ''' <summary>
    ''' Returns text with key c added when the states and dform allow it, else text unchanged.
    ''' "-" goes first, or straight after E; "." once, before E; decimals typed are limited to
    ''' dform's, if it has any. Text is capped at 24 characters.
    ''' </summary>
    Public Function addchar(ByVal text As String, ByVal c As Char, ByVal dform As Integer) As String
        Dim epos As Integer = text.IndexOf("E")
        ' Decimals come from bits 4 to 7. For example, dform 35 (hex 23) gives 2 decimals and 3
        ' integer digits.
        Dim decimals As Integer = (dform >> 4) And 15
        ' At 24 characters every key is refused, including sign, point and exponent.
        If text.Length >= 24 Then Return text
        Select Case c
            Case "0"c To "9"c
                Dim ppos As Integer = text.IndexOf(".")
                ' With 2 decimals, "1.2" gives 3 - 1 = 2, which is not over 2, so the "5" is
                ' added. "1.25" then gives 3, which is over 2, so a further digit is refused.
                ' Digits after an E are not limited.
                If ppos >= 0 And epos < 0 And decimals > 0 And text.Length - ppos > decimals Then Return text
                Return text & c
            Case "-"c
                ' A leading minus is accepted only on empty text. A second minus is accepted only
                ' right after the E, so "-" can never follow a digit.
                If text = "" And allowed(classnumin.states.negative) Then Return "-"
                If epos >= 0 And epos = text.Length - 1 And allowed(classnumin.states.negativeexp) Then Return text & "-"
            ' A comma is stored as ".", so the text always parses with the invariant culture.
            Case "."c, ","c
                If allowed(classnumin.states.decimalpoint) And text.IndexOf(".") < 0 And epos < 0 Then Return text & "."
            Case "E"c, "e"c
                ' E needs at least one digit before it and is always stored upper-case, which is
                ' what the IndexOf("E") tests elsewhere rely on.
                If allowed(classnumin.states.exponent) And epos < 0 And text.IndexOfAny("0123456789".ToCharArray) >= 0 Then Return text & "E"
        End Select
        Return text
    End Function

    Public Shared Function parsevalue(ByVal text As String, ByRef value As Double) As Boolean
        ' Float with the invariant culture accepts "-1.5E-3". It rejects "", "-" and "1E", and
        ' these keep the form open.
        Return Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value)
    End Function

    Private Sub settext(ByVal text As String)
        ' Only the first change restores the normal colours; later calls just replace the text.
        If untouched Then
            untouched = False
            txtValue.BackColor = Me.BackColor : txtValue.ForeColor = Color.Black : paneltxtValue.BackColor = Me.BackColor
        End If
        txtValue.Text = text
        ' The caret is moved to the end so the box always shows it after the last character.
        txtValue.SelectionStart = txtValue.Text.Length
    End Sub

    Private Sub frmOBDAREX_MainMenu_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' Every character is marked handled so the text box never edits itself. Characters outside
        ' the list, such as Backspace's, are simply dropped.
        e.Handled = True
        If "0123456789-.,Ee".Contains(e.KeyChar) Then
            ' While untouched, the first accepted key starts from empty text, so it replaces the
            ' shown value instead of extending it.
            settext(addchar(If(untouched, "", txtValue.Text), e.KeyChar, numin.dform))
        End If
    End Sub
#End Region
#Region " Local Timers "
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
#End Region
#Region " Allocated Soft key Events "
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        numin.action = classnumin.actionresults.quit
        ' Setting DialogResult closes the modal form, and the caller reads numin.action.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        settext("")
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' While untouched, C clears the whole value. After that it removes the last character, and
        ' does nothing on empty text.
        If untouched Then settext("") Else If txtValue.Text <> "" Then settext(txtValue.Text.Substring(0, txtValue.Text.Length - 1))
    End Sub
    ''' <summary>
    ''' An empty or unfinished number ("-", "1E") keeps the form open.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim v As Double
        ' On a failed parse, numin.value and numin.action are left as they were.
        If parsevalue(txtValue.Text, v) Then
            numin.value = v
            numin.action = classnumin.actionresults.entered
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub
#End Region
#Region " Main Key Events "
    Private Sub frmMeasurementDisplay_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' While a soft key is held, timerKeydown is enabled and repeated KeyDowns are ignored, so
        ' auto-repeat cannot press it again.
        If timerKeydown.Enabled = False Then
            Dim me_e As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseDown(sender, me_e)
                Case Keys.F2
                    picboxSoftB_MouseDown(sender, me_e)
                Case Keys.F3, Keys.Back
                    picboxSoftC_MouseDown(sender, me_e)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseDown(sender, me_e)
                ' Arrow and Tab keys are swallowed without action. Any other key returns unhandled
                ' so digits still reach KeyPress.
                Case Keys.Left, Keys.Right, Keys.Tab, Keys.Up, Keys.Down
                    Exit Select
                Case Else
                    Exit Sub
            End Select
            e.Handled = True
        End If
    End Sub
    Private Sub frmMeasurementDisplay_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim me_e As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        ' KeyUp uses the same key mapping as KeyDown, so each mapped key releases the soft key it
        ' pressed.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseUp(sender, me_e)
            Case Keys.F2
                picboxSoftB_MouseUp(sender, me_e)
            Case Keys.F3, Keys.Back
                picboxSoftC_MouseUp(sender, me_e)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseUp(sender, me_e)
            Case Keys.Left, Keys.Right, Keys.Tab, Keys.Up, Keys.Down
                Exit Select
            Case Else
                Exit Sub
        End Select
        e.Handled = True
    End Sub
#End Region
#Region "Picture Box Custom Paint Events"
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"c
        timerKeydown.Enabled = True
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        ' The click fires only while timerKeydown is still enabled, i.e. after a matching
        ' MouseDown. A release without a press does nothing.
        If timerKeydown.Enabled = True Then
            picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
            timerKeydown.Enabled = False
            picboxSoftA_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Button captions come from lang.keyrefs by fixed index, so those entries must stay in
        ' place.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
        softKeyDown = "B"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
            timerKeydown.Enabled = False
            picboxSoftB_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(9), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
        softKeyDown = "C"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
            timerKeydown.Enabled = False
            picboxSoftC_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(15), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
        softKeyDown = "D"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
            timerKeydown.Enabled = False
            picboxSoftD_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(16), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub
#End Region
    Private Sub frmOBDAREX_NumericalEntry_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        drawmenuframe(e.Graphics, True)
        ' The rectangle is drawn 3 pixels outside the value panel on each side, as a frame around
        ' the entry box.
        e.Graphics.DrawRectangle(stdpen, paneltxtValue.Left - 3, paneltxtValue.Top - 3, paneltxtValue.Width + 5, paneltxtValue.Height + 5)
    End Sub

    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged
        Dim g As Graphics = Me.CreateGraphics()
        ' A title wider than its label is shortened with "..." to two pixels less than the label
        ' width.
        If g.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            trimstring(g, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
        End If
        g.Dispose()
    End Sub
End Class
