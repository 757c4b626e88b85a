''' <summary>
''' A modal yes/no confirmation screen that shows a user name and another name (actname), then
''' closes with DialogResult Yes from soft button C or No from soft button D. Keys and mouse share
''' one path: KeyDown and KeyUp build a fake left-click and call the same MouseDown and MouseUp
''' handlers, and each MouseUp restores the button colour and runs that button's Click routine. The
''' caller must set username and actname before the form loads, because Load copies them into labels
''' only once. A timer keeps redrawing the header into one shared bitmap until C or D stops it.
''' </summary>
Public Class MenuSetupUsersCFRReview
    ''' <summary>
    ''' Allocated once and redrawn in place on every timer tick, so each tick avoids creating a new
    ''' bitmap.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Read only in Load, so changing it after the form is shown has no effect; the empty default
    ''' leaves the label blank.
    ''' </summary>
    Public username As String = ""
    Public actname As String = ""
    ''' <summary>
    ''' When True, the next key-up is swallowed and the flag is cleared, so that release does not
    ''' trigger a button.
    ''' </summary>
    Public buttonheld As Boolean

    ' this code runs when the form gets loaded
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' This Graphics is needed only while the standard controls are laid out, which is why it
        ' is disposed straight after.
        Dim g As Graphics = Me.CreateGraphics

        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)

        g.Dispose()

        Me.BackColor = backgroundcolour

        labTitle.Text = lang.names(163)
        labTitle.Font = stdfont

        labUsernameCaption.Text = lang.names(160) & ":"
        labUsernameCaption.Font = stdfont

        labUsername.Text = username
        labUsername.Font = stdfont

        labActNameCaption.Text = lang.names(161) & ":"
        labActNameCaption.Font = stdfont

        labActName.Text = actname
        labActName.Font = stdfont

        labText.Text = lang.dialogsnext(149, 2)
        labText.Font = stdfont

        'Updates the header on the menu form
        timerUpdateHeader_Tick(sender, e)

        ' The tick handler is called directly first so the header is drawn before the first timer
        ' interval passes.
        timerUpdateHeader.Enabled = True

    End Sub

    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Simulate a button press
        Dim mevent As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        ' Each button has two keys: Escape and F1 press A, Up and F2 press B, Down and F3 press C,
        ' Enter and F4 press D.
        Select Case e.KeyCode
            ' F1 or >[ key is DOWN
            Case Keys.F1, Keys.Escape
                Call picboxSoftA_MouseDown(sender, mevent)

                ' F2 or /\ key is DOWN
            Case Keys.F2, Keys.Up
                Call picboxSoftB_MouseDown(sender, mevent)

                ' F3 or \/ key is DOWN
            Case Keys.F3, Keys.Down
                Call picboxSoftC_MouseDown(sender, mevent)

                ' F4 or <] key is DOWN
            Case Keys.F4, Keys.Enter
                Call picboxSoftD_MouseDown(sender, mevent)

        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim mevent As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        ' Simulate a button press

        If buttonheld = False Then
            ' For example, pressing Enter colours D as down on KeyDown; on release this calls D's
            ' MouseUp, which restores the colour and sets DialogResult to No.
            Select Case e.KeyCode
                ' F1 or >[ key is UP
                Case Keys.F1, Keys.Escape
                    Call picboxSoftA_MouseUp(sender, mevent)

                    ' F2 or /\ key is UP
                Case Keys.F2, Keys.Up
                    Call picboxSoftB_MouseUp(sender, mevent)

                    ' F3 or \/ key is UP
                Case Keys.F3, Keys.Down
                    Call picboxSoftC_MouseUp(sender, mevent)

                    ' F4 or <] key is UP
                Case Keys.F4, Keys.Enter
                    Call picboxSoftD_MouseUp(sender, mevent)

            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' A and B have empty Click routines, so their keys and clicks only change the button colour.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The header timer is stopped before the result is set, so no tick runs while the form
        ' closes.
        timerUpdateHeader.Enabled = False

        Me.DialogResult = Windows.Forms.DialogResult.Yes

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        timerUpdateHeader.Enabled = False

        Me.DialogResult = Windows.Forms.DialogResult.No

    End Sub
    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' The click is raised from MouseUp rather than from a Click event. Mouse capture sends
        ' MouseUp to the pressed control, so releasing the mouse outside the button still counts
        ' as a click.
        Call picboxSoftA_Click(sender, e)
    End Sub
    ''' <summary>
    ''' A and B paint nothing, so only C and D show a label.
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint

    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        ' C is labelled with key text 18 and D with key text 19, both drawn middle-left.
        Call drawbutton(lang.keyrefs(18 + 0), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        Call drawbutton(lang.keyrefs(19 + 0), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' draw the header with it's new data
        Call drawHeader(headerbitmap, labTitle.Text)

        'display the composed header - refresh the whole thing
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' The form background is cleared before the menu frame is drawn, so each repaint starts
        ' from the background colour.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)

    End Sub

End Class
