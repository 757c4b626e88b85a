''' <summary>
''' A dialog form for editing an IPv4 address as four octet text boxes, driven by four soft keys and
''' by digit key presses. On load it splits the incoming `ipaddressin.address` text on dots into
''' `addressarray` and fills the boxes. `entryindex` names the active box: `highlightvalue` inverts
''' that box's colours, and the form's `Paint` draws a frame around it. Digits typed at form level
''' clear an untouched box and move to the next box after a third valid digit. Committing goes
''' through `updateipaddress`, which writes a new `IPAddress` back to `ipaddressin` before
''' `DialogResult` closes the form. Keyboard keys reach the soft keys through the same
''' `MouseDown`/`MouseUp` handlers, with `timerKeydown` marking a press in progress.
''' </summary>
Public Class frmOBDAREX_IPEntry
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Read and changed only by `txtValue_KeyPress`, which moves it one step past `negative`.
    ''' </summary>
    Private state As classnumin.states = classnumin.states.negative
    Public minst As classnumin.states = classnumin.states.negative
    Public maxst As classnumin.states = classnumin.states.negativeexp
    ''' <summary>
    ''' Index 0 to 3 of the active octet box; the `KeyPress` handler briefly sets it to 4 while
    ''' committing.
    ''' </summary>
    Public entryindex As Integer = 0
    Private addressarray() As String
    ''' <summary>
    ''' One bitmap reused on every header timer tick: 480 pixels wide, with its height from
    ''' `globals.headerheight`.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)
    ''' <summary>
    ''' Letter of the soft key last pressed down, set by each `MouseDown` handler.
    ''' </summary>
    Friend softKeyDown As Char

#Region " Initialisation "
    ''' <summary>
    ''' Sets up layout, labels and fonts from `ipaddressin`, then shows the original octets with the
    ''' first box selected.
    ''' </summary>
    Private Sub frmOBDAREX_NumericalEntry_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' load values passed by ipaddress in
        Dim filefont As Font = New Font(stdfontface, 12, FontStyle.Regular)
        ' A temporary `Graphics` is needed only for `layoutstdobjects` and is disposed right
        ' after.
        Dim g As Graphics = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        Me.BackColor = backgroundcolour
        addressarray = ipaddressin.address.ToString.Split("."c)
        labTitle.Text = ipaddressin.title
        labTitle.Font = stdfont
        labCaption.Text = ipaddressin.caption
        labCaption.Font = stdfont
        labNote.Text = ipaddressin.note
        labNote.Font = filefont
        ' The note caption and `PictureBox1` are shown only when `ipaddressin` carries a non-empty
        ' note.
        labNoteCaption.Visible = (ipaddressin.note <> "")
        labNoteCaption.Text = lang.names(126)
        labNoteCaption.Font = filefont

        PictureBox1.Visible = (ipaddressin.note <> "")
        entryindex = 0

        initdisplay()
        ' Draws the header once now, so it is not blank until the timer first fires.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub
    ''' <summary>
    ''' Refills all four boxes from `addressarray`, which still holds the address as loaded, so this
    ''' discards every edit; it is also what soft key B runs.
    ''' </summary>
    Private Sub initdisplay()
        entryindex = 0
        txtAddress0.Text = addressarray(0)
        txtAddress1.Text = addressarray(1)
        txtAddress2.Text = addressarray(2)
        txtAddress3.Text = addressarray(3)
        highlightvalue(entryindex)
        txtAddress0.Focus()
        ' Repaint so the form's `Paint` handler moves the frame to box 0.
        Me.Refresh()
    End Sub
#End Region
#Region " Update Entries "
    ''' <summary>
    ''' Gives the box at `index` black background, white text and a black panel, and returns the
    ''' other three to the form colour. The black background also tells the `KeyPress` handler that
    ''' the box is untouched and should be cleared by the next digit. An index outside 0 to 3, such
    ''' as 4, leaves no box highlighted.
    ''' </summary>
    Private Sub highlightvalue(ByVal index As Integer)
        ' hightlight selected item
        If index = 0 Then
            txtAddress0.BackColor = Color.Black
            txtAddress0.ForeColor = Color.White
            paneltxtAddress0.BackColor = Color.Black
        Else
            txtAddress0.BackColor = Me.BackColor
            txtAddress0.ForeColor = Color.Black
            paneltxtAddress0.BackColor = Me.BackColor
        End If
        If index = 1 Then
            txtAddress1.BackColor = Color.Black
            txtAddress1.ForeColor = Color.White
            paneltxtAddress1.BackColor = Color.Black
        Else
            txtAddress1.BackColor = Me.BackColor
            txtAddress1.ForeColor = Color.Black
            paneltxtAddress1.BackColor = Me.BackColor
        End If
        If index = 2 Then
            txtAddress2.BackColor = Color.Black
            txtAddress2.ForeColor = Color.White
            paneltxtAddress2.BackColor = Color.Black
        Else
            txtAddress2.BackColor = Me.BackColor
            txtAddress2.ForeColor = Color.Black
            paneltxtAddress2.BackColor = Me.BackColor
        End If
        If index = 3 Then
            txtAddress3.BackColor = Color.Black
            txtAddress3.ForeColor = Color.White
            paneltxtAddress3.BackColor = Color.Black
        Else
            txtAddress3.BackColor = Me.BackColor
            txtAddress3.ForeColor = Color.Black
            paneltxtAddress3.BackColor = Me.BackColor
        End If
    End Sub
    ''' <summary>
    ''' Returns `True` and stores the new address in `ipaddressin.address` only when all four boxes
    ''' convert to bytes. Otherwise it returns `False` and leaves `ipaddressin` as it was. Example:
    ''' "10", "0", "0", "256" fails on the last box because 256 is out of byte range.
    ''' </summary>
    Public Function updateipaddress() As Boolean
        Dim addressbyte(3) As Byte
        Dim allparsed As Boolean
        ' allparsed stays True only while every part parses, so parsing stops at the first bad
        ' field.
        allparsed = strtobyte(txtAddress0.Text, addressbyte(0))
        If allparsed Then allparsed = strtobyte(txtAddress1.Text, addressbyte(1))
        If allparsed Then allparsed = strtobyte(txtAddress2.Text, addressbyte(2))
        If allparsed Then allparsed = strtobyte(txtAddress3.Text, addressbyte(3))
        If allparsed Then
            Try
                ' A four-byte array gives an IPv4 address; any exception from the constructor is
                ' turned into `False`.
                Dim newaddress As New System.Net.IPAddress(addressbyte)
                ipaddressin.address = newaddress
                updateipaddress = True
            Catch ex As Exception
                updateipaddress = False
            End Try
        Else
            updateipaddress = False
        End If

    End Function
    ''' <summary>
    ''' `CByte` checks the range, so "0" to "255" succeed, while "", "abc" or "300" throw and give
    ''' `False`. On failure `outbyte` is not assigned.
    ''' </summary>
    Public Function strtobyte(ByVal instring As String, ByRef outbyte As Byte) As Boolean
        Try
            outbyte = CByte(instring)
            strtobyte = True
        Catch ex As Exception
            strtobyte = False
        End Try
    End Function
#End Region
#Region " Local Timers "

    ''' <summary>
    ''' Redraws the shared header bitmap with the current title and hands it to the header picture
    ''' box.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
#End Region
#Region " Allocated Soft key Events "
#Region " Soft Key A "
    ''' <summary>
    ''' Soft key A: marks the action as quit; setting `DialogResult` closes the modal dialog with
    ''' Cancel.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ipaddressin.action = classipaddressin.ipaddressinaction.quit
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub picboxSoftA_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
#End Region
#Region " Soft Key B "
    ''' <summary>
    ''' Soft key B: restores the four boxes to the loaded address and reselects the first one.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        initdisplay()
    End Sub
    Private Sub picboxSoftB_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
#End Region
#Region " Soft Key C "
    ''' <summary>
    ''' Soft key C on boxes 0 to 2 moves to the next box only if the current text is a valid byte;
    ''' an empty box does nothing. On the last box it commits like soft key D, but only when that
    ''' box is not empty.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim txt As TextBox = returnactivetxt(entryindex)
        Dim aByte As Byte
        If entryindex < 3 Then
            If txt.Text <> "" Then
                If strtobyte(txt.Text, aByte) Then
                    entryindex = entryindex + 1
                    highlightvalue(entryindex)
                    Dim txt2 As TextBox = returnactivetxt(entryindex)
                    Me.Refresh()
                    txt2.Focus()
                    ' Put the cursor at the end so further digits append rather than insert.
                    txt2.SelectionStart = txt2.Text.Length
                Else
                    ' An out-of-range entry such as "300" is clamped to "255" and the selection
                    ' stays on this box.
                    txt.Text = "255"
                    txt.SelectionStart = txt.Text.Length
                End If
            End If
        Else
            If txt.Text <> "" Then
                If updateipaddress() Then
                    ipaddressin.action = classipaddressin.ipaddressinaction.enter
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                End If
            End If
        End If
    End Sub
    Private Sub picboxSoftC_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
#End Region
#Region " Soft Key D "
    ''' <summary>
    ''' Soft key D commits from any box; if any box fails to convert, nothing happens and the dialog
    ''' stays open.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If updateipaddress() Then
            ipaddressin.action = classipaddressin.ipaddressinaction.enter
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub
    Private Sub picboxSoftD_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
#End Region
#End Region
#Region " Text Numerical Entry Events "
    ''' <summary>
    ''' Form-level digit entry. Non-digits are swallowed. A digit into a still-highlighted box first
    ''' empties it, so typing replaces the old octet. Once a box holds two characters, the third
    ''' digit decides between moving on and clamping.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Dim allowedchars As String = "0123456789"
        If allowedchars.Contains(e.KeyChar) = False Then
            e.Handled = True
        End If
        Dim aByte As Byte
        If allowedchars.Contains(e.KeyChar) Then
            Dim txt As TextBox = returnactivetxt(entryindex)
            Dim pnl As Panel = returnactivepanel(entryindex)
            ' The black background is the untouched marker set by `highlightvalue`; clearing it
            ' here means only the first digit wipes the box.
            If txt.BackColor = Color.Black Then txt.Text = "" : txt.BackColor = Me.BackColor : txt.ForeColor = Color.Black : pnl.BackColor = Me.BackColor
            If txt.Text.Length = 2 Then
                ' Example: the box holds "19" and '2' is typed; "192" converts, so entry moves on.
                ' With "30" and '0', "300" fails and the clamp branch runs.
                If strtobyte(txt.Text + e.KeyChar, aByte) Then
                    entryindex = entryindex + 1
                    ' An index of 4 means the digit completed the last box: it is appended by
                    ' hand, marked handled, and the whole address is committed.
                    If entryindex = 4 Then
                        txt.Text += e.KeyChar
                        e.Handled = True
                        If updateipaddress() Then
                            ipaddressin.action = classipaddressin.ipaddressinaction.enter
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                        Else
                            ' Commit failed, so stay on the last box; the `highlightvalue` call
                            ' below then highlights it again.
                            entryindex = entryindex - 1
                        End If
                    End If
                    ' After a successful commit `entryindex` is 4, so no box is highlighted, and
                    ' `returnactivetxt(4)` falls back to the last box.
                    highlightvalue(entryindex)
                    Dim txt2 As TextBox = returnactivetxt(entryindex)
                    Me.Refresh()
                    txt2.Focus()
                    txt2.SelectionStart = txt2.Text.Length
                Else
                    txt.Text = "255"
                    txt.SelectionStart = txt.Text.Length
                    ' Re-highlighting the clamped "255" means the next digit replaces it rather
                    ' than extending it.
                    txt.BackColor = Color.Black : txt.ForeColor = Color.White : pnl.BackColor = Color.Black
                    e.Handled = True
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' `Case Else` maps 3 and every other index, including 4, to the last box; `returnactivepanel`
    ''' below uses the same mapping.
    ''' </summary>
    Private Function returnactivetxt(ByVal index As Integer) As TextBox
        Select Case index
            Case 0 : Return txtAddress0
            Case 1 : Return txtAddress1
            Case 2 : Return txtAddress2
            Case Else : Return txtAddress3
        End Select
    End Function
    Private Function returnactivepanel(ByVal index As Integer) As Panel
        Select Case index
            Case 0 : Return paneltxtAddress0
            Case 1 : Return paneltxtAddress1
            Case 2 : Return paneltxtAddress2
            Case Else : Return paneltxtAddress3
        End Select
    End Function

#End Region
#Region " Main Key Events "
    'Key Codes:
    'Return 13
    'Escape 27
    'Back 8
    'Delete 46
    'Spc 32
    '<-- 37
    '--> 39
    Private Sub frmMeasurementDisplay_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Ignored while `timerKeydown` is enabled, so auto-repeat of a held key cannot press a
        ' soft key again. F1/Escape, F2/Back, F3/Right and F4/Enter act as soft keys A to D, using
        ' a synthetic left-button mouse event. Left, Tab, Up and Down are consumed with no action.
        ' Any other key leaves through `Exit Sub` without setting `Handled`.
        If timerKeydown.Enabled = False Then
            Dim me_e As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseDown(sender, me_e)
                Case Keys.F2, Keys.Back
                    picboxSoftB_MouseDown(sender, me_e)
                Case Keys.F3, Keys.Right
                    picboxSoftC_MouseDown(sender, me_e)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseDown(sender, me_e)
                Case Keys.Left
                    Exit Select
                Case Keys.Tab
                    Exit Select
                Case Keys.Up
                    Exit Select
                Case Keys.Down
                    Exit Select
                Case Else
                    Exit Sub
            End Select
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same key mapping as `KeyDown`, but releases the soft key; the action itself runs only if the
    ''' matching `MouseUp` still finds the press marked.
    ''' </summary>
    Private Sub frmMeasurementDisplay_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim me_e As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseUp(sender, me_e)
            Case Keys.F2, Keys.Back
                picboxSoftB_MouseUp(sender, me_e)
            Case Keys.F3, Keys.Right
                picboxSoftC_MouseUp(sender, me_e)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseUp(sender, me_e)
            Case Keys.Left
                Exit Select
            Case Keys.Tab
                Exit Select
            Case Keys.Up
                Exit Select
            Case Keys.Down
                Exit Select
            Case Else
                Exit Sub
        End Select
        e.Handled = True
    End Sub
#End Region
#Region "Picture Box Custom Paint Events"
    ''' <summary>
    ''' Shows the pressed colour, records the key letter and enables `timerKeydown` as the
    ''' press-in-progress flag checked by `MouseUp` and `KeyDown`.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"c
        timerKeydown.Enabled = True
    End Sub
    ''' <summary>
    ''' Acts only while the press is still marked: restores the colour, clears the flag, then runs
    ''' the click action, so soft keys fire on release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
            timerKeydown.Enabled = False
            picboxSoftA_Click(sender, e)
        End If
    End Sub
    ''' <summary>
    ''' Labels each soft key from `lang.keyrefs` and draws it in its position in the button row.
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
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
        drawbutton(lang.keyrefs(22), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
    ''' <summary>
    ''' Draws the menu frame, then a rectangle 3 pixels outside the active box's panel. When
    ''' `entryindex` is 4, no case matches and no frame is drawn.
    ''' </summary>
    Private Sub frmOBDAREX_NumericalEntry_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        drawmenuframe(e.Graphics, True)
        Select Case entryindex
            Case 0 : e.Graphics.DrawRectangle(stdpen, paneltxtAddress0.Left - 3, paneltxtAddress0.Top - 3, paneltxtAddress0.Width + 5, paneltxtAddress0.Height + 5)
            Case 1 : e.Graphics.DrawRectangle(stdpen, paneltxtAddress1.Left - 3, paneltxtAddress1.Top - 3, paneltxtAddress1.Width + 5, paneltxtAddress1.Height + 5)
            Case 2 : e.Graphics.DrawRectangle(stdpen, paneltxtAddress2.Left - 3, paneltxtAddress2.Top - 3, paneltxtAddress2.Width + 5, paneltxtAddress2.Height + 5)
            Case 3 : e.Graphics.DrawRectangle(stdpen, paneltxtAddress3.Left - 3, paneltxtAddress3.Top - 3, paneltxtAddress3.Width + 5, paneltxtAddress3.Height + 5)
        End Select
    End Sub

    ''' <summary>
    ''' When the first box holds exactly one character and `state` is still `negative`, it advances
    ''' `state` by one.
    ''' </summary>
    Private Sub txtValue_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If txtAddress0.Text <> "" Then
            If Len(txtAddress0.Text) = 1 Then
                If state = classnumin.states.negative Then state += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gives the first box the selected colours without changing its panel, and puts the cursor
    ''' after its text.
    ''' </summary>
    Private Sub frmOBDAREX_NumericalEntry_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        txtAddress0.BackColor = Color.Black
        txtAddress0.ForeColor = Color.White
        txtAddress0.SelectionStart = txtAddress0.Text.Length
    End Sub
    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged
        'Attempts to ensur text fits in to one line
        Dim g As Graphics = Me.CreateGraphics()
        If g.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            ' The title is shortened only when its measured width exceeds the label; it is trimmed
            ' with "..." to 2 pixels under the label width.
            trimstring(g, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
        End If
        g.Dispose()
    End Sub
    ''' <summary>
    ''' Caps the first box at 24 characters; longer text is cut and the cursor is placed at the end.
    ''' </summary>
    Private Sub txtValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtAddress0.TextChanged
        If txtAddress0.Text <> "" Then
            If txtAddress0.Text.Length > 24 Then
                txtAddress0.Text = txtAddress0.Text.Substring(0, 24)
                txtAddress0.SelectionStart = 24
            End If
        End If
    End Sub


    Private Sub txtValue_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

    End Sub

    Private Sub txtValue_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

    End Sub


End Class
