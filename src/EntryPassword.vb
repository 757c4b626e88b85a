''' <summary>
''' Runs a modal PIN dialog; callers read result and enteredpin after ShowDialog returns. Typed
''' characters pass through addchar into enteredpin and are echoed by showpin. KeyDown and KeyUp map
''' the F-keys, Esc, Backspace and Enter onto the four soft keys: each MouseDown arms timerKeydown,
''' and each MouseUp acts only while it is armed. D and C go through finish, which closes the form
''' only when complete accepts the PIN. timerRFID can also close the form by itself when it reads a
''' known tag. Load swaps globalheadercolour for headercolour and FormClosed puts it back, so the
''' two steps must stay paired.
''' </summary>
Public Enum passwordentryresult
    quit = 0
    enter = 1
    change = 2
End Enum

''' <summary>
''' PIN entry: pinlen digits, shown as stars. D or Enter gives result enter, C (shown only with
''' showchange) gives change, A or Esc gives quit. With allowoverride an entry may start with "*"
''' and then be of any length. With allowrfid a paired tag gives enter with that user's PIN.
''' The form does not check the PIN: the callers compare enteredpin.
''' </summary>
Public Class EntryPassword
    Public title As String
    Public caption As String
    ''' <summary>
    ''' Number of digits in a normal PIN. showpin and complete both use it, so set it before the
    ''' form is shown.
    ''' </summary>
    Public pinlen As Integer = 3
    ''' <summary>
    ''' Color.Empty leaves the global header colour as it is. FormClosed resets this to Empty, so
    ''' each showing that wants a colour must set it again.
    ''' </summary>
    Public headercolour As Color = Color.Empty
    Public allowrfid As Boolean
    Public showchange As Boolean
    Public allowoverride As Boolean
    Public buttonheld As Boolean
    Public enteredpin As String = ""
    Public result As passwordentryresult
    ''' <summary>
    ''' Holds globalheadercolour from Load so that FormClosed can restore it when headercolour
    ''' replaced it.
    ''' </summary>
    Private previousheadercolour As Color
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Letter of the soft key last pressed down, written by each MouseDown handler.
    ''' </summary>
    Friend softKeyDown As Char

    Private Sub EntryPassword_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        Me.BackColor = backgroundcolour
        previousheadercolour = globalheadercolour
        If headercolour <> Color.Empty Then globalheadercolour = headercolour
        labTitle.Text = title
        labTitle.Font = stdfont
        labCaption.Text = caption
        labCaption.Font = stdfont
        ' result starts as quit, so any close not made through a soft key or a tag reads as quit.
        ' enteredpin is cleared because the same instance may be shown again still holding the
        ' last PIN.
        result = passwordentryresult.quit
        enteredpin = ""
        showpin()
        ' Mono keeps the last DialogResult into the next ShowDialog, which would stop timerRFID.
        Me.DialogResult = Windows.Forms.DialogResult.None
        timerRFID.Enabled = allowrfid
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    Private Sub EntryPassword_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        timerRFID.Enabled = False
        timerUpdateHeader.Enabled = False
        globalheadercolour = previousheadercolour
        headercolour = Color.Empty
    End Sub

    ''' <summary>
    ''' One star per key typed, then "_" up to pinlen.
    ''' </summary>
    Private Sub showpin()
        ' With pinlen 3, "12" shows "**_". An override "*12345" is longer than pinlen, so Max
        ' clamps the padding to zero and six stars show.
        labPin.Text = New String("*"c, enteredpin.Length) & New String("_"c, Math.Max(0, pinlen - enteredpin.Length))
    End Sub

    ''' <summary>
    ''' Returns pin with key c added: digits up to pinlen, or, with allowoverride, a leading "*"
    ''' after which up to 14 characters are taken.
    ''' </summary>
    Public Function addchar(ByVal pin As String, ByVal c As Char) As String
        ' Any other character, such as a letter, Enter, Esc or Backspace, falls through and
        ' returns pin unchanged.
        If c = "*"c Then
            ' The star is taken only as the first character and only with allowoverride; a later
            ' star is ignored.
            If pin = "" And allowoverride Then Return "*"
        ElseIf c >= "0"c And c <= "9"c Then
            If pin.StartsWith("*") Then
                ' The limit counts the star, so an override holds at most 13 digits: "*" plus 13
                ' digits has length 14, and further digits are dropped.
                If pin.Length < 14 Then Return pin & c
            ElseIf pin.Length < pinlen Then
                ' With pinlen 3, "12" plus "3" gives "123", while "123" plus "4" stays "123".
                Return pin & c
            End If
        End If
        Return pin
    End Function

    ''' <summary>
    ''' A PIN is complete at pinlen digits, or at two or more characters when it starts with "*".
    ''' </summary>
    Public Function complete(ByVal pin As String) As Boolean
        ' A lone "*" is not complete; "*7" is.
        If pin.StartsWith("*") Then Return pin.Length > 1
        Return pin.Length = pinlen
    End Function

    Private Sub finish(ByVal how As passwordentryresult)
        ' An incomplete PIN leaves result and DialogResult untouched, so pressing D or C early
        ' does nothing and the dialog stays open.
        If complete(enteredpin) Then
            result = how
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    Private Sub EntryPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' Handled is set for every character, so no control on the form receives typed keys. The
        ' special keys act through KeyDown and KeyUp instead.
        e.Handled = True
        enteredpin = addchar(enteredpin, e.KeyChar)
        showpin()
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' A tag paired with a user (users.member(i).tagid) enters that user's PIN.
    ''' </summary>
    Private Sub timerRFID_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerRFID.Tick
        ' Stopped while reading so that the next tick cannot overlap a slow read. It is restarted
        ' at the end unless a match has closed the form.
        timerRFID.Enabled = False
        If RFID_Status() <> 0 Then
            Dim rfidcard(15) As Byte
            RFID_Read(17, rfidcard)
            ' Only the first 10 characters of cardnumber are compared with tagid, so a shorter
            ' result matches no user.
            Dim cardnumber As String = convertarrayofbytestostring(rfidcard, 1, 12)
            For c As Integer = 0 To users.member.Count - 1
                ' The first user in member order with this tag wins, and that user's stored PIN
                ' becomes enteredpin.
                If cardnumber.Length >= 10 AndAlso users.member(c).tagid = cardnumber.Substring(0, 10) Then
                    enteredpin = users.member(c).pin
                    result = passwordentryresult.enter
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Exit For
                End If
            Next
        End If
        If Not Me.DialogResult = Windows.Forms.DialogResult.OK Then timerRFID.Enabled = True
    End Sub

#Region " Soft keys "
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        result = passwordentryresult.quit
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        enteredpin = ""
        showpin()
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If showchange Then finish(passwordentryresult.change)
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        finish(passwordentryresult.enter)
    End Sub

    Private Sub EntryPassword_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' While timerKeydown runs, a soft key is already down, so repeated KeyDown events from a
        ' held key are ignored until its release.
        If timerKeydown.Enabled = False Then
            Dim me_e As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseDown(sender, me_e)
                Case Keys.F2, Keys.Back
                    picboxSoftB_MouseDown(sender, me_e)
                Case Keys.F3
                    picboxSoftC_MouseDown(sender, me_e)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseDown(sender, me_e)
                Case Else
                    Exit Sub
            End Select
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' While buttonheld is set, one KeyUp (the release of the key that opened this form) is
    ''' swallowed and the flag cleared.
    ''' </summary>
    Private Sub EntryPassword_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If buttonheld Then
            buttonheld = False
            Exit Sub
        End If
        ' The release becomes the matching soft key's MouseUp, which does the work; KeyDown only
        ' colours the key.
        Dim me_e As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseUp(sender, me_e)
            Case Keys.F2, Keys.Back
                picboxSoftB_MouseUp(sender, me_e)
            Case Keys.F3
                picboxSoftC_MouseUp(sender, me_e)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseUp(sender, me_e)
            Case Else
                Exit Sub
        End Select
        e.Handled = True
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"c
        timerKeydown.Enabled = True
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        ' Acts only when this form saw the press and it has not yet been released, so a release
        ' without its press does nothing. The B, C and D handlers below keep the same rule.
        If timerKeydown.Enabled = True Then
            picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
            timerKeydown.Enabled = False
            picboxSoftA_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
        softKeyDown = "B"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
            timerKeydown.Enabled = False
            picboxSoftB_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(9), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
        softKeyDown = "C"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
            timerKeydown.Enabled = False
            picboxSoftC_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        ' Without showchange the C key shows no label, matching picboxSoftC_Click, which then does
        ' nothing.
        drawbutton(If(showchange, lang.keyrefs(27), ""), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
        softKeyDown = "D"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
            timerKeydown.Enabled = False
            picboxSoftD_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(16), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub
#End Region

    Private Sub EntryPassword_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        drawmenuframe(e.Graphics, True)
        ' The frame sits 3 pixels outside panelPin on the left and top and 2 on the right and
        ' bottom: a panel at x 100 with width 200 gives a frame from 97 to 302.
        e.Graphics.DrawRectangle(stdpen, panelPin.Left - 3, panelPin.Top - 3, panelPin.Width + 5, panelPin.Height + 5)
    End Sub
End Class
