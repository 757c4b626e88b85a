' Runs an automatic LED current setup on the sensor over the ComPol serial port and shows the
' outcome. Load lays out the screen and starts timerCollectProgressData. Each timer tick then
' advances a small state machine held in progress. In GETSET it sends Esc, "A" and the target
' aimabsod. In STARTED it counts up to 32 incoming characters on the progress bar, then reads the
' achieved value and the LED current and fills the results panel. Paint shows a wait screen until
' the state reaches FINSHED, and only then does softkey A draw "Quit" and close the form.
Imports System.Threading
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Xml.Serialization
Imports PRILATEC.polsensor
Imports System.Math

Public Class MenuServiceSettingsLEDAuto


    ''' <summary>
    ''' The states rise in this order, and Paint relies on it by testing progress &lt;
    ''' PROGRESS_FINSHED.
    ''' </summary>
    Const PROGRESS_GETSET As Integer = 0
    Const PROGRESS_STARTED As Integer = 1
    Const PROGRESS_FINSHED As Integer = 2


    Private headerbitmap As New Bitmap(480, headerheight)
    Dim progress As Integer
    ''' <summary>
    ''' Target value written to the sensor on the first timer tick and later compared with the value
    ''' the sensor reports; the caller sets it before showing the form.
    ''' </summary>
    Public aimabsod As Single
    ''' <summary>
    ''' While True, the next key release is swallowed: KeyUp clears the flag instead of running the
    ''' softkey release.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        Me.BackColor = backgroundcolour
        panelResults.BackColor = backgroundcolour
        ' With an emulated sensor the dialog returns OK at once, so the timer is never enabled and
        ' no serial exchange happens.
        If config.service.emulatedpol <> 0 Then
            Me.DialogResult = DialogResult.OK
            Exit Sub
        End If
        ' Draws the header immediately rather than waiting for the header timer's first tick.
        timerUpdateHeader_Tick(sender, e)

        panelResults.Visible = False

        progress = PROGRESS_GETSET ' clear progress
        timerCollectProgressData.Enabled = True  ' start data collection collecting

        BsProgressBar1.value = 0
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, _
                             ByVal e As System.Windows.Forms.KeyEventArgs) _
                             Handles Me.KeyDown
        ' Builds a synthetic left-button event so that F1 to F4 and their alias keys reuse the
        ' softkey mouse handlers.
        Dim mousedown As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, mousedown)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, mousedown)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, mousedown)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, mousedown)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, _
                           ByVal e As System.Windows.Forms.KeyEventArgs) _
                           Handles Me.KeyUp

        Dim mouseup As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        If buttonheld <> True Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, mouseup)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, mouseup)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, mouseup)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, mouseup)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ' Softkeys

    ' Softkey A
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' Click acts only once the state is FINSHED, so releasing A during collection just
        ' restores the colour.
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Quit is drawn only after the results arrive; the picboxSoftA.Refresh in the timer tick
        ' repaints it at that moment.
        If progress = PROGRESS_FINSHED Then
            drawbutton("Quit", e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If progress = PROGRESS_FINSHED Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    ' Softkey B
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub


    ' Softkey C

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub


    ' Softkey D
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
    End Sub


    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ' output

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        ' The wait screen stays up through both GETSET and STARTED.
        If progress < PROGRESS_FINSHED Then

            Dim glyphdrawstring As String = lang.dialogs(104) & lang.dialogs(105)

            ' Works on a copy of the image, so disposing it below leaves PictureBoxWait.Image
            ' intact.
            Dim wbitGlyph = New Bitmap(PictureBoxWait.Image)
            Dim imAttr = New ImageAttributes()
            ' Keying on the top-left pixel's colour makes that colour transparent, so the glyph's
            ' background does not show.
            imAttr.SetColorKey(wbitGlyph.GetPixel(0, 0), wbitGlyph.GetPixel(0, 0))

            Dim destRect2 = New Rectangle(36, 64, wbitGlyph.Width, wbitGlyph.Height)

            e.Graphics.DrawImage(wbitGlyph, destRect2, 0, 0, _
                                 wbitGlyph.Width, wbitGlyph.Height, _
                                 GraphicsUnit.Pixel, imAttr)
            imAttr.Dispose()
            wbitGlyph.Dispose()

            e.Graphics.DrawString(lang.names(120), stdfontbold, _
                                            Brushes.Black, 110, 70)
            Dim stringrect As New RectangleF(110, 101, 360, 50)
            e.Graphics.DrawString("Setting LED Current", stdnarrowfont, _
                                            Brushes.Black, stringrect)

        End If
    End Sub

    Private Sub timerCollectProgressData_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCollectProgressData.Tick
        ' Static keeps the count between ticks. The form is shown again as the same instance,
        ' so each run sets it back to zero.
        Static progressbytessent As Integer
        Dim result As Boolean
        Dim response As String = ""
        Select Case progress
            Case PROGRESS_GETSET
                ' Restarts the progress count for this run.
                progressbytessent = 0
                ' Pauses, clears stale input, then sends Esc followed by "A". The reply line is
                ' read into response before the target is written.
                DozeMS(400)
                polsensor.flushcompol()
                ComPol.Write(Chr(27))
                ComPol.Write("A")
                DozeMS(50)
                result = polsensor.inputstringcompol(response)

                ' Sends the target as text ended by the port's NewLine.
                ComPol.WriteLine(aimabsod.ToString)

                ' From the next tick the state machine waits for the sensor's progress characters.
                progress = PROGRESS_STARTED
            Case PROGRESS_STARTED

                ' Reads at most one character per tick, so the bar moves one step per tick. The
                ' cap of 32 stops this reading once the bar is full.
                If ComPol.BytesToRead > 0 AndAlso progressbytessent < 32 Then
                    Dim z As String = ComPol.ReadChar
                    progressbytessent += 1
                    BsProgressBar1.value = progressbytessent

                End If
                ' 32 matches the progress bar maximum. After it, each tick checks for the result
                ' until it arrives.
                If progressbytessent = 32 Then ' SetNewLEDCurrent first
                    ' Nothing has arrived yet, so the tick leaves and the next tick checks again.
                    If ComPol.BytesToRead = 0 Then Exit Sub
                    Dim data As String
                    ' Two bytes are read and thrown away before the result lines.
                    data = ComPol.ReadByte
                    data = ComPol.ReadByte
                    Dim valfine As Single
                    result = polsensor.inputstringcompol(response)
                    ' The line is expected as name=value, and the text after the first "=" is
                    ' parsed. For example, "X=0.85" gives 0.85. A line without "=" makes the index
                    ' throw.
                    valfine = Convert.ToSingle(response.Split("=")(1))

                    ' read autoset offset
                    result = polsensor.inputstringcompol(response)
                    ' The second line carries the LED current, parsed as a 16-bit integer and
                    ' stored on pol.
                    pol.ledcurrent = Convert.ToInt16(response.Split("=")(1))


                    ' A pass needs the reported value within 0.01 of the target. With a target of
                    ' 1.00, 0.995 gives a difference of 0.005 and passes, while 0.98 gives 0.02
                    ' and fails.
                    If Math.Abs(aimabsod - valfine) < 0.01 Then
                        labResult.Text = "LED Setup Passed"

                    Else
                        labResult.Text = "LED Setup Failed"
                    End If

                    labAimABSOD.Text = aimabsod.ToString
                    labActualOD.Text = valfine.ToString
                    labLEDCurrent.Text = pol.ledcurrent.ToString

                    ' The Select has no branch for FINSHED, so the timer keeps ticking but does
                    ' nothing further.
                    progress = PROGRESS_FINSHED
                    BsProgressBar1.Visible = False

                    ' The form and softkey A are repainted before the panel appears, so the wait
                    ' screen is gone and Quit is drawn.
                    Me.Refresh() ' solves screen transition flash
                    picboxSoftA.Refresh()

                    panelResults.Visible = True
                    ' Clears any bytes left on the port after the two result lines.
                    polsensor.flushcompol()

                End If

        End Select
    End Sub

End Class
