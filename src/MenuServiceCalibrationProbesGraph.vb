' Shows a live line chart of recent Peltier temperatures around the setpoint, redrawn on each tick
' of timerUpdateHeader. The four soft buttons, or their keys, quit the screen and shift or zoom
' the vertical range. Load must run first: it sets the range, creates the chart bitmap, pens and
' font that updateChartProbe draws with, and runs one tick by hand before starting the timer. ymin
' and ymax are the shared state: the B and C buttons change them, and every redraw maps values to
' pixels from them. The D button flips adjustmentMode, which decides both what B and C do and the
' labels they paint.
Option Strict On
Public Class MenuServiceCalibrationProbesGraph

    ''' <summary>
    ''' Rebuilt by drawHeader on every timer tick, then shown in picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, globals.headerheight)

    ''' <summary>
    ''' Bottom and top of the visible temperature range. Every redraw maps ymin to the bottom pixel
    ''' row and ymax to the top, dividing by ymax - ymin, so ymax must stay above ymin.
    ''' </summary>
    Dim ymin As Single
    Dim ymax As Single
    ''' <summary>
    ''' The range is split into this many equal steps, which gives one more label than this number.
    ''' B and C in move mode shift by diff / 8, which is exactly one step only while this stays 8.
    ''' </summary>
    Dim noofmajorgridlines As Integer = 8

    Const ADJUSTMENTMODE_ZOOM As Integer = 0
    Const ADJUSTMENTMODE_MOVE As Integer = 1
    ''' <summary>
    ''' Holds one of the two constants above. picboxSoftD_Click cycles it, and the B and C handlers
    ''' read it on click and on paint.
    ''' </summary>
    Dim adjustmentMode As Integer

    Dim bmChart As Bitmap

    Dim penblack As Pen
    Dim pengrey As Pen
    Dim penblue As Pen
    Dim penred As Pen
    Dim pengreen As Pen
    Dim fttiny As Font
    Dim sbtextonform As SolidBrush

    ''' <summary>
    ''' When True, the next key release only clears this flag, and the soft button's release action
    ''' is skipped.
    ''' </summary>
    Public buttonheld As Boolean
    Private Sub MenuServiceCalibrationProbesGraph_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Clear(Color.MidnightBlue)
        g.Dispose()
        Me.BackColor = backgroundcolour

        ' Starts with a 2-degree window centred on the setpoint, e.g. a setpoint of 20 gives 19 to
        ' 21.
        ymin = teccontrol.setpoint - 1
        ymax = teccontrol.setpoint + 1
        adjustmentMode = ADJUSTMENTMODE_MOVE
        bmChart = New Bitmap(picChartProbe.Width, picChartProbe.Height)

        penblack = New Pen(Color.Black)
        pengrey = New Pen(Color.Gray)
        penblue = New Pen(Color.Blue)
        penred = New Pen(Color.Red)
        pengreen = New Pen(Color.Green)
        fttiny = New Font("Tahoma", 7, FontStyle.Bold)
        sbtextonform = New SolidBrush(Color.Black)

        ' Draws once straight away so the chart is filled before the first timer interval passes.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, "Peltier Data")
        picboxHeaderInfo.Image = CType(headerbitmap, Image)
        updateChartProbe()
    End Sub
    Private Sub recenterchart(ByVal centeredon As Integer)
        Dim ymiddle As Single
        Dim increment As Single
        Dim diff = ymax - ymin
        increment = diff / noofmajorgridlines
        ' Rounds the chosen probe's latest reading to the nearest grid step and centres the
        ' unchanged span on it. E.g. with span 2 (step 0.25), a reading of 20.13 gives 80.52,
        ' which rounds to 81, so the centre is 20.25 and the range becomes 19.25 to 21.25.
        ymiddle = CSng(CLng(teccontrol.previoustemps(centeredon, 0) * (1 / increment))) / (1 / increment)
        ymin = ymiddle - diff / 2
        ymax = ymiddle + diff / 2
    End Sub
    Private Sub updateChartProbe()
        Dim indexYpoint As Integer = 0
        Dim increments As Single
        Dim bmg As Graphics
        Dim ymajorgridline As Single
        Dim prevfloatYpoint(3) As Single
        Dim pen As Pen
        Dim sizef As SizeF
        Dim index As Single
        Dim precision As String = "0.0"
        If (ymax - ymin) < 1 Then ' if diff less than 1C then show one extra dp
            precision = "0.00"
        End If

        ' Value step between neighbouring gridlines, e.g. span 2 over 8 steps gives 0.25.
        increments = (ymax - ymin) / noofmajorgridlines
        bmg = Graphics.FromImage(bmChart)
        Dim y(4) As Single
        Dim ypoint(4) As Integer

        bmg.Clear(Color.White)
        'draw (0-3C,0-5C, probe temp up/down: light green rectangle
        Dim tempy As Single
        tempy = teccontrol.setpoint + instrument.peltieraccuracylimit
        ' Converts a temperature to a pixel row, measured down from the top. E.g. with height 200,
        ' range 19 to 21 and a band top of 20.5: 200 - (1.5 / 2) * 200 = 50.
        tempy = CSng(picChartProbe.Height - ((tempy - ymin) / (ymax - ymin)) * picChartProbe.Height)
        Dim height As Single
        ' Band height is the accuracy limit on both sides of the setpoint, scaled by pixels per
        ' degree.
        height = (instrument.peltieraccuracylimit * 2) / (ymax - ymin) * picChartProbe.Height
        Using sbband As New SolidBrush(Color.LightGreen)
            bmg.FillRectangle(sbband, 0, CInt(tempy), bmChart.Width, CInt(height))
        End Using

        'draw label on left hand margin
        For indexYpoint = 0 To noofmajorgridlines
            ' Loops from the bottom (index 0, value ymin) up to the top (value ymax), with each
            ' label formatted to the precision chosen above.
            ymajorgridline = ymin + increments * indexYpoint
            'label on left hand side
            Dim text As String = ymajorgridline.ToString(precision)
            sizef = bmg.MeasureString(text, fttiny)

            'don't draw labels for beginning and end values because they get cut off
            If indexYpoint = 0 Then
                'draw bottom label
                bmg.DrawString(text, fttiny, sbtextonform, 12, picChartProbe.Height - sizef.Height)
            ElseIf indexYpoint = noofmajorgridlines Then
                'draw top value
                bmg.DrawString(text, fttiny, sbtextonform, 12, 0)
            Else
                'work out the location of the item to draw
                Dim ytext As Integer = CInt(picChartProbe.Height - ((picChartProbe.Height) / noofmajorgridlines * indexYpoint))
                ' The gridline that matches the setpoint, compared in hundredths of a degree, is
                ' drawn black; all other gridlines are grey.
                If CLng((ymin + increments * indexYpoint) * 100) = CLng(teccontrol.setpoint * 100) Then
                    pen = penblack
                Else
                    pen = pengrey
                End If
                ' Dashed line: 4-pixel dashes every 10 pixels, starting 6 pixels past the label's
                ' width so the label stays readable.
                For index = sizef.Width + 6 To picChartProbe.Width Step 10
                    bmg.DrawLine(pen, CInt(index), ytext, CInt(index + 4), ytext)
                Next
                'draw label on grid at intervals
                bmg.DrawString(text, fttiny, sbtextonform, 12, ytext - sizef.Height / 2)
            End If
        Next

        'draw points of graphs
        For indexYpoint = 0 To teccontrol.noofprevioustemps - 1
            '3 Probes data to print
            For indexprobe = 0 To 3
                'for each probe
                'calculate y
                Dim indextemps As Integer
                ' Maps the four plotted series to rows 0, 7, 5 and 6 of previoustemps, drawn in
                ' black, blue, red and green in that order.
                If indexprobe = 0 Then
                    indextemps = 0
                ElseIf indexprobe = 1 Then
                    indextemps = 7   'cunning
                ElseIf indexprobe = 2 Then
                    indextemps = 5
                Else
                    indextemps = 6
                End If
                ' Uses the same value-to-row mapping as the band. Readings outside ymin to ymax
                ' give rows above 0 or below the height, so those parts of the line fall off the
                ' chart.
                y(indexprobe) = CSng(picChartProbe.Height - ((teccontrol.previoustemps(indextemps, indexYpoint) - ymin) / (ymax - ymin)) * picChartProbe.Height)
                'calculate ypoint
                Try
                    ' CInt throws when a reading lies so far out of range that the row overflows
                    ' an Integer. That point is then drawn at row 0, the top edge.
                    ypoint(indexprobe) = CInt(y(indexprobe))
                Catch ex As Exception
                    ypoint(indexprobe) = 0
                End Try

                'convert and prevent overflow of Int
            Next
            ' The first sample has no previous point, so lines start at the second. Each sample
            ' moves 2 pixels to the right, so sample n sits at x = 2n.
            If Not (indexYpoint = 0) Then
                bmg.DrawLine(penblack, (indexYpoint - 1) * 2, CInt(prevfloatYpoint(0)), (indexYpoint) * 2, ypoint(0))
                bmg.DrawLine(penblue, (indexYpoint - 1) * 2, CInt(prevfloatYpoint(1)), (indexYpoint) * 2, ypoint(1))
                bmg.DrawLine(penred, (indexYpoint - 1) * 2, CInt(prevfloatYpoint(2)), (indexYpoint) * 2, ypoint(2))
                bmg.DrawLine(pengreen, (indexYpoint - 1) * 2, CInt(prevfloatYpoint(3)), (indexYpoint) * 2, ypoint(3))
            End If
            For indexprobe = 0 To 3
                ' Keeps this sample's rows as the start points for the next sample's line
                ' segments.
                prevfloatYpoint(indexprobe) = ypoint(indexprobe)
            Next
        Next

        ' Status text at the top of the chart, from x = 240, showing the peltier direction and
        ' heat/cool values.
        bmg.DrawString("Direction=" + peltier.direction.ToString + ",Heatcool=" + peltier.heatcool.ToString, fttiny, sbtextonform, 240, 0)
        ' Assigning the same bitmap each time makes the picture box show the freshly drawn
        ' contents.
        bmg.Dispose()
        picChartProbe.Image = bmChart
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' Keys reuse the mouse handlers, which ignore the event arguments, so a fixed left-button
        ' event is passed. Pressing a key only changes the button colour; the action runs on
        ' release.
        Dim dummymouseevent As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                Call picboxSoftA_MouseDown(sender, dummymouseevent)
            Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up

                Call picboxSoftB_MouseDown(sender, dummymouseevent)
            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down

                Call picboxSoftC_MouseDown(sender, dummymouseevent)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter

                Call picboxSoftD_MouseDown(sender, dummymouseevent)
        End Select
    End Sub
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim dummymouseevent As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        ' Release runs the button's MouseUp and so its click action. A held-button flag instead
        ' swallows this one release and resets itself.
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                    Call picboxSoftA_MouseUp(sender, dummymouseevent)
                Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                    Call picboxSoftB_MouseUp(sender, dummymouseevent)
                Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                    Call picboxSoftC_MouseUp(sender, dummymouseevent)
                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                    Call picboxSoftD_MouseUp(sender, dummymouseevent)
                Case Windows.Forms.Keys.Left
                Case Windows.Forms.Keys.Right
                Case Else
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Stops redraws before the result is set, since setting DialogResult closes the form when
        ' it is shown modally.
        timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        'shut things before quitting e.g. timers, temperature gathering, emission
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim diff As Single
        diff = ymax - ymin
        If adjustmentMode = ADJUSTMENTMODE_ZOOM Then
            ' Zoom in halves the span by taking a quarter off each end, e.g. 19 to 21 becomes 19.5
            ' to 20.5. It stops once the span is 0.08 or less, so the range never collapses to
            ' zero.
            If diff > 0.08 Then
                ymin += diff / 4
                ymax -= diff / 4
            End If
        ElseIf adjustmentMode = ADJUSTMENTMODE_MOVE Then
            ' Move shifts both ends up by one eighth of the span, keeping the span the same.
            ymin += diff / 8
            ymax += diff / 8
        End If
        updateChartProbe()
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim diff As Single
        diff = ymax - ymin

        If adjustmentMode = ADJUSTMENTMODE_ZOOM Then
            ' Zoom out adds a quarter of the span to each end, making it 1.5 times wider with no
            ' upper limit. So zoom in and then zoom out turns span 2 into 1 and then 1.5, not back
            ' to 2.
            ymin -= diff / 4
            ymax += diff / 4
        ElseIf adjustmentMode = ADJUSTMENTMODE_MOVE Then
            ymin -= diff / 8
            ymax -= diff / 8
        End If
        updateChartProbe()
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Cycles zoom, then move, then zoom again.
        adjustmentMode += 1
        If adjustmentMode > ADJUSTMENTMODE_MOVE Then
            adjustmentMode = ADJUSTMENTMODE_ZOOM
        End If
        ' Repaints B and C so their labels match the new mode.
        picboxSoftB.Refresh()
        picboxSoftC.Refresh()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' Restores the button colour and then runs its action, as happens for both mouse and key
        ' releases.
        Call picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Label text comes from the shared language table rather than being fixed here.
        Dim text = lang.keyrefs(1)
        drawbutton(text, e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        If adjustmentMode = ADJUSTMENTMODE_MOVE Then
            Dim text As String
            text = "Move Up"
            drawbutton(text, e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        ElseIf adjustmentMode = ADJUSTMENTMODE_ZOOM Then
            Dim text As String
            text = "Zoom In"
            drawbutton(text, e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown

        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp

        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        If adjustmentMode = ADJUSTMENTMODE_MOVE Then
            Dim text As String
            text = "Move Down"
            drawbutton(text, e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        ElseIf adjustmentMode = ADJUSTMENTMODE_ZOOM Then
            Dim text As String
            text = "Zoom Out"
            drawbutton(text, e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp

        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        Dim text As String
        text = "Adjust"
        drawbutton(text, e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Clears to the form's background colour before drawing the shared menu frame on top.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

End Class
