''' <summary>
''' Shown by the span calibration while the sensor buffer is not yet stable. Each tick collects a
''' reading and draws the stabilising progress; the form closes with OK once the buffer is stable,
''' or with Cancel when the user quits (soft key A).
''' </summary>
Public Class MenuCalibSpanWait
    Private headerbitmap As New Bitmap(480, headerheight)
    Private stats As New PRILATEC.stats.classStatsForm(Me.ToString)
    Public buttonheld As Boolean
    ''' <summary>
    ''' Frame index of the spinner, from 0 to 7. drawprogress shows frame line and then advances it,
    ''' wrapping 7 back to 0.
    ''' </summary>
    Private line As Integer

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = CreateGraphics()
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        BackColor = backgroundcolour
        labTitle.Font = stdfont
        labTitle.Text = lang.names(7)
        ' Restarts the spinner at its first frame each time the form is shown.
        line = 0
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
        timerCheckStable.Enabled = True
    End Sub

    Private Sub timerCheckStable_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCheckStable.Tick
        ' Stopped while collect runs so that ticks cannot pile up. It is restarted only on the
        ' not-stable path, so closing with OK leaves it off.
        timerCheckStable.Enabled = False
        polsensor.pol.collect()
        If polsensor.pol.polbufstatus = polsensor.classPol.polbufstatuses.stable Then
            DialogResult = Windows.Forms.DialogResult.OK
        Else
            ' Draws straight onto the form between paints, so the bar and spinner move on every
            ' tick.
            Dim g As Graphics = CreateGraphics()
            drawprogress(g)
            g.Dispose()
            timerCheckStable.Enabled = True
        End If
    End Sub

    ' The spinner, "please wait", the stabilising text and a bar of the buffer's fill.
    Private Sub drawprogress(ByVal g As Graphics)
        Dim bm As New Bitmap(480, 112)
        Dim g2 As Graphics = Graphics.FromImage(bm)
        g2.FillRectangle(stdbrushwhite, 0, 0, 480, 112)
        g2.DrawImage(My.Resources.bm_smallergreyonwhite, New Rectangle(28, 28, 60, 60), New Rectangle(60 * line, 0, 60, 60), GraphicsUnit.Pixel)
        g2.DrawString(lang.names(120), stdfontbold, stdbrushblack, 112, 22)
        g2.DrawString(lang.names(130), stdfont, stdbrushblack, 112, 46)
        g2.DrawRectangle(stdpen, 112, 76, 340, 16)
        ' The fill sits one pixel inside the 340 by 16 border. polbufperfull is capped at 100, so
        ' 50 gives CInt(169.5) = 170 pixels and 120 gives the full 339.
        g2.FillRectangle(New SolidBrush(COLOUR_HEADER_SUCCESS), 113, 77, CInt(339 * Math.Min(polsensor.pol.polbufperfull, 100) / 100), 15)
        ' The whole panel is built off-screen and copied in one step, 4 pixels below the header.
        g.DrawImage(bm, 0, headerheight + 4)
        g2.Dispose()
        bm.Dispose()
        line = (line + 1) Mod 8
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 Or e.KeyCode = Keys.Escape Then picboxSoftA_MouseDown(sender, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' While buttonheld is set, the next key release is swallowed once and the flag cleared.
        If Not buttonheld Then
            ' Only releases that are not swallowed are counted in the key statistics.
            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)
            If e.KeyCode = Keys.F1 Or e.KeyCode = Keys.Escape Then picboxSoftA_MouseUp(sender, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
        Else
            buttonheld = False
        End If
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' The stability timer is stopped first so that no further collect runs after the user
        ' quits.
        timerCheckStable.Enabled = False
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoft_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftB.Paint, picboxSoftC.Paint, picboxSoftD.Paint
        drawbutton("", e.Graphics, CType(sender, PictureBox), stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        ' A full repaint redraws the progress too, which also advances the spinner one frame.
        drawprogress(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Stops polling before the key statistics are saved.
        timerCheckStable.Enabled = False
        stats.save()
    End Sub
End Class
