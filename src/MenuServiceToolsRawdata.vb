' Shows live raw values read from the shared pol object, refreshed by a collection timer, with
' four soft buttons that respond to the mouse or the keyboard. On load the shared controls are
' laid out, the header is drawn, and both timers start. Key presses are routed into the same
' MouseDown and MouseUp handlers as mouse input, so the colour feedback and the action live in one
' place, and the action runs on release. Soft A stops collection and closes the form with OK, and
' soft D pauses or resumes collection. Soft B and C only change colour.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Bitmap

Public Class MenuServiceToolsRawdata
    Private presetmenuindex As Integer = 0
    ''' <summary>
    ''' Reused on every header tick and then assigned to the header picture box, so its size must
    ''' match what drawHeader paints into it.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' This Graphics is only needed for the layout call and is disposed straight after it.
        Dim mygraphics As Graphics = Me.CreateGraphics()
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, mygraphics)
        mygraphics.Dispose()

        Me.BackColor = backgroundcolour

        ' Draws the header right away so it shows before the first timer interval has passed.
        Call timerUpdateHeader_Tick(sender, e)
        timerCollectPol.Enabled = True
        timerUpdateHeader.Enabled = True
        Call timerUpdateHeader_Tick(sender, e)

        Exit Sub
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A placeholder argument, because the routed handlers only change colours and call the
        ' click actions and never read the button or position.
        Dim mouseargs As New MouseEventArgs(MouseButtons.Middle, 0, 0, 0, 0)
        Select Case e.KeyCode
            ' Each soft button has both a function key and a navigation key, so F1 and Escape both
            ' act as Quit.
            Case Keys.F1, Keys.Escape
                Call picboxSoftA_MouseDown(sender, mouseargs)
            Case Keys.F2, Keys.Up
                Call picboxSoftB_MouseDown(sender, mouseargs)
            Case Keys.F3, Keys.Down
                Call picboxSoftC_MouseDown(sender, mouseargs)
            Case Keys.F4, Keys.Enter
                Call picboxSoftD_MouseDown(sender, mouseargs)
        End Select
    End Sub

    ''' <summary>
    ''' Mirrors KeyDown: a held key keeps the down colour, and the action runs only when the key is
    ''' released.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim mouseargs As New MouseEventArgs(MouseButtons.Middle, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                Call picboxSoftA_MouseUp(sender, mouseargs)
            Case Keys.F2, Keys.Up
                Call picboxSoftB_MouseUp(sender, mouseargs)
            Case Keys.F3, Keys.Down
                Call picboxSoftC_MouseUp(sender, mouseargs)
            Case Keys.F4, Keys.Enter
                Call picboxSoftD_MouseUp(sender, mouseargs)
        End Select
    End Sub

    ''' <summary>
    ''' Has no Handles clause and is reached only through MouseUp. Stopping the timer first prevents
    ''' further polling, and setting DialogResult ends a modal ShowDialog.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        timerCollectPol.Enabled = False
        DialogResult = DialogResult.OK
    End Sub


    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Toggles polling. On resume it collects once at once so the labels do not wait a full
    ''' interval. Refresh repaints the button so its caption swaps.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If timerCollectPol.Enabled Then
            timerCollectPol.Enabled = False
        Else
            Call timerCollectPol_Tick(sender, e)
            timerCollectPol.Enabled = True
        End If
        picboxSoftD.Refresh()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Restores the up colour and then runs the action, so a press is only acted on when it is
    ''' released.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        Call picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton("Quit", e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        ' The caption names what a press will do, so it reads Pause while collection is running.
        If timerCollectPol.Enabled Then
            drawbutton("Pause", e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        Else
            drawbutton("Continue", e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws into the same bitmap on every tick rather than allocating a new one.
        drawHeader(headerbitmap, "Live Raw Data...")
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Clears to the form colour first so the frame is drawn on a clean background.
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

    Private Sub timerCollectPol_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCollectPol.Tick
        ' collect runs first so that every label below shows values from the same new sample.
        pol.collect()
        labPhase.Text = pol.phase.ToString
        labPhaseavg.Text = pol.phaseavg.ToString
        labPhasefreq.Text = pol.phasefreq.ToString
        labCvled.Text = pol.cvled.ToString
        labPolbuf.Text = pol.polbuf.ToString
        labLeveldb.Text = pol.leveldb.ToString
        labAbsod.Text = pol.absod.ToString
        labOdz.Text = pol.odz.ToString
        labOd.Text = pol.od.ToString
        labMotorfluc.Text = pol.motorfluc.ToString
        labMotorv.Text = pol.motorv.ToString
        ' temps is read at indices 0 and 1, so it must hold at least two entries.
        labTppolprobe.Text = pol.temps(0).ToString
        labTppolpcb.Text = pol.temps(1).ToString
    End Sub
End Class
