''' <summary>
''' Shows the details of one syslog event (date, time, type, user and text) as a dialog with four
''' soft buttons. The caller fills the public event fields before showing the form. Load then sets
''' every caption from lang.names and copies the fields into labels. Key presses are sent into the
''' same soft-button MouseDown and MouseUp handlers that clicks use. MouseDown changes a button's
''' colour, and MouseUp restores it and calls that button's Click routine. Only button A acts: it
''' stops the header timer and closes the dialog with OK, and meanwhile the timer keeps redrawing a
''' header bitmap.
''' </summary>
Public Class MenuDataSyslogEvent

    ''' <summary>
    ''' Load copies these fields into the labels once, so they must be set before the form is shown;
    ''' Paint also reads eventtext on each repaint.
    ''' </summary>
    Public eventdate As String
    Public eventtime As String
    Public eventtype As String
    Public eventuser As String
    Public eventtext As String

    ''' <summary>
    ''' A single bitmap is redrawn in place on every timer tick and then assigned again to
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' When True, the next KeyUp is swallowed and the flag is cleared, so that key release fires no
    ''' MouseUp or Click.
    ''' </summary>
    Public buttonheld As Boolean

#Region "Initial load"
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim graphpointer As Graphics = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, graphpointer)
        Me.BackColor = backgroundcolour
        labTitle.Font = stdfont
        labTitle.Text = lang.names(196)
        labDateCaption.Font = stdnarrowfont
        labDateCaption.Text = lang.names(136)
        labTimeCaption.Font = stdnarrowfont
        labTimeCaption.Text = lang.names(89)
        labTypeCaption.Font = stdnarrowfont
        labTypeCaption.Text = lang.names(199) + ":"
        labUserCaption.Font = stdnarrowfont
        labUserCaption.Text = lang.names(200) + ":"
        labTextCaption.Font = stdnarrowfont
        labTextCaption.Text = lang.names(201) + ":"
        labDate.Font = stdnarrowfont
        labDate.Text = eventdate
        labTime.Font = stdnarrowfont
        labTime.Text = eventtime
        labType.Font = stdnarrowfont
        labType.Text = eventtype
        labUser.Font = stdnarrowfont
        labUser.Text = eventuser
        labText.Font = stdnarrowfont
        labText.Text = eventtext

        ' resize user font if not fit
        Dim size As SizeF = graphpointer.MeasureString(eventuser, labText.Font)
        ' The graphics object came from CreateGraphics and was already passed to layoutstdobjects;
        ' it must not be used after this point.
        graphpointer.Dispose()
        If size.Width > labUser.Width - 2 Then
            Dim narrowerfont As New Font("Tahoma", 10, FontStyle.Regular)
            labUser.Font = narrowerfont
            labUser.Top = 93
        Else
            labUser.Font = labText.Font
            labUser.Top = 86
        End If

        ' Calling the tick handler directly draws the header now, rather than after the first
        ' timer interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub
#End Region

#Region "Key press response"
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' 2 ^ 20 is a Double, converted here to the MouseButtons value 1048576, which is Left; the
        ' handlers called below never read it.
        Dim unusedmousebuttonclick As New System.Windows.Forms.MouseEventArgs(2 ^ 20, 0, 0, 0, 0)

        ' F1/Escape, F2/Up, F3/Down and F4/Enter map to soft buttons A to D.
        Select Case e.KeyCode
            Case 112, 27 '112 = f1, 27=escape
                picboxSoftA_MouseDown(sender, unusedmousebuttonclick)
            Case 113, 38 '113 = f2, 38=up
                picboxSoftB_MouseDown(sender, unusedmousebuttonclick)
            Case 114, 40 '114 = f3, 40=down
                picboxSoftC_MouseDown(sender, unusedmousebuttonclick)
            Case 115, 13 '115 = f4, 13=enter
                picboxSoftD_MouseDown(sender, unusedmousebuttonclick)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim unusedmousebuttonclick As New System.Windows.Forms.MouseEventArgs(2 ^ 20, 0, 0, 0, 0)
        ' A held button makes the release go unanswered, and the flag is reset for the next key.
        If Not buttonheld Then
            Select Case e.KeyCode
                Case 112, 27 '112 = f1, 27=escape
                    picboxSoftA_MouseUp(sender, unusedmousebuttonclick)
                Case 113, 38 '113 = f2, 38=up
                    picboxSoftB_MouseUp(sender, unusedmousebuttonclick)
                Case 114, 40 '114 = f3, 40=down
                    picboxSoftC_MouseUp(sender, unusedmousebuttonclick)
                Case 115, 13 '115 = f4, 13=enter
                    picboxSoftD_MouseUp(sender, unusedmousebuttonclick)
            End Select
        Else
            buttonheld = False
        End If
    End Sub
#End Region

#Region "physical buttons"
    ''' <summary>
    ''' The Click routines have no Handles clause, so they run only when a MouseUp handler calls
    ''' them.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        timerUpdateHeader.Enabled = False
        ' The timer is stopped first so it does not redraw the header after the dialog closes;
        ' setting DialogResult closes a modal form.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    ''' <summary>
    ''' B, C and D do nothing when pressed apart from their colour change.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
#End Region

#Region "Physical button graphical response"
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' This is Friend, so code outside the class can call it to release button A as if it had been
    ''' clicked.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Only button A gets a caption; the Paint handlers for B, C and D are empty, so those
        ' buttons show only their background colour.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint

    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
    End Sub

#End Region

#Region "Eye candy and background utility"
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The title string lang.names(196) is the same one Load puts in labTitle.
        drawHeader(headerbitmap, lang.names(196))
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' The form is cleared to its background colour first, so the frame and text are drawn
        ' fresh on each paint.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)

        ' The event text is drawn in a 364 by 89 box whose top left corner is at 110, 124, in
        ' addition to being set on labText.
        DrawStringLeftAlign(e.Graphics, eventtext, stdnarrowfont, stdbrushblack, New RectangleF(110, 124, 364, 89))
    End Sub
#End Region

End Class
