' Collects up to ten copies of the current measurement in the shared statistics buffer and shows
' the mean, minimum, maximum, spread and standard deviation of the buffered values. Each time the
' form loads, setuptext adds the current result and recomputes every statistic into the form's
' arrays, which Paint then draws. The print soft key writes each buffered measurement and then the
' analysis, either through pdfoutput or as text to the printer. While it prints, the shared result
' holds the means and is restored afterwards. Keyboard keys go through the same MouseDown/MouseUp
' handlers as the soft keys, and the form's DialogResult tells the caller what happened.
Imports System.Text

Public Class frmPrintStatistics
    ''' <summary>
    ''' Reused on every header timer tick and assigned to picboxHeaderInfo each time.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Dim sumx, sumx2 As Double
    ''' <summary>
    ''' Indexed by statistic: 0 reading, 1 temperature, 2 od, 3 eqconsts(3), 4 eqconsts(0); indexes
    ''' 3 and 4 are only filled when scaleequation is 104, and this form never writes index 5.
    ''' </summary>
    Dim min(5), max(5), mean(5), spread(5), stddev(5) As Double
    Dim x As Double

    ''' <summary>
    ''' When True, the next KeyUp only clears this flag, so that key release fires no soft-key
    ''' action.
    ''' </summary>
    Public buttonheld As Boolean
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim g As Graphics = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()

        Me.BackColor = backgroundcolour

        setuptext(True)

        ' Called directly so the header is drawn at once instead of after the first timer
        ' interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    Sub menuupdate()

    End Sub

    Sub setuptext(Optional ByVal init As Boolean = False)
        Dim n As Integer
        Dim counting As Byte
        Dim newresult As classresult
        Dim statcount As Integer

        ' The buffer holds ten entries; once it is full the current result is not added, but the
        ' statistics are still recomputed over the entries already stored.
        If statresults.count < 10 Then
            newresult = New classresult
            ' make a copy of current reading and add it to current statistics buffer
            statresults.measurement(statresults.count) = newresult
            ' copycontents copies its first argument into its second, the same way the print
            ' handler uses it to save and restore result.
            result.copycontents(result, statresults.measurement(statresults.count))
            'increment count until it reaches buffer limit
            statresults.count += 1
        End If

        ' Loop bound 2 covers reading, temperature and od; scale equation 104 extends it to 4 to
        ' add the two equation constants.
        statcount = 2
        If (methods.selectedmethod.scaleequation = 104) Then statcount += 2

        For counting = 0 To statcount ' one less than no. entries to buffer
            sumx = 0
            sumx2 = 0
            For n = 0 To statresults.count - 1
                If counting = 0 Then
                    ' Each value is formatted to its displayed precision and parsed back, so the
                    ' statistics match the printed figures; for example a temperature of 21.47
                    ' becomes "21.5" and then 21.5.
                    x = CDbl(statresults.measurement(n).reading.ToString(dformToStringFormat(statresults.measurement(n).numformat)))
                ElseIf counting = 1 Then
                    x = CDbl(statresults.measurement(n).temp(0).ToString("0.0"))
                ElseIf counting = 2 Then
                    x = CDbl(statresults.measurement(n).od.ToString("0.0"))
                ElseIf counting = 3 Then
                    x = CDbl(statresults.measurement(n).eqconsts(3).ToString(dformToStringFormat(statresults.measurement(n).numformat)))
                Else
                    x = CDbl(statresults.measurement(n).eqconsts(0).ToString("0.00"))
                End If
                sumx += x
                sumx2 += x ^ 2
                ' The n = 0 test seeds min and max from the first entry, which replaces values
                ' left over from an earlier call.
                If (n = 0 Or x > max(counting)) Then
                    max(counting) = x
                End If
                If (n = 0 Or x < min(counting)) Then
                    min(counting) = x
                End If
            Next
            ' Count is at least 1 here, because an empty buffer always gets the current result
            ' added above.
            mean(counting) = sumx / statresults.count
            spread(counting) = max(counting) - min(counting)
            If statresults.count > 1 Then 'stdev undefined if n=1
                ' Uses sqrt((n*Σx² − (Σx)²) / (n*(n−1))); for readings 1, 2, 3 that is (3*14 − 36)
                ' / (3*2) = 1, giving 1. With a single entry, stddev keeps whatever value it had
                ' before.
                stddev(counting) = Math.Sqrt(((statresults.count * sumx2) - (sumx ^ 2)) / (statresults.count * (statresults.count - 1)))
                ' Rounding can push the numerator slightly below zero for identical values, which
                ' makes Sqrt return NaN, so the result is forced to 0.
                If Double.IsNaN(stddev(counting)) Then
                    stddev(counting) = 0
                End If
            End If
        Next
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A synthetic left-button event lets function and navigation keys reuse the soft-key mouse
        ' handlers; the action itself runs on KeyUp.
        Dim dummye As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, dummye)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, dummye)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, dummye)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, dummye)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim dummye As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, dummye)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, dummye)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, dummye)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, dummye)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'Cancel
        Me.DialogResult = Windows.Forms.DialogResult.Abort
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'clear and cancel
        If msgpopup.showdialog(lang.dialogs(9), lang.dialogs(134), lang.keyrefsmuli(New Integer() {1, 0, 18, 19}), 4, False, False, False, False, False) = 4 Then
            statresults.count = 0
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        End If
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ndec As Integer
        Dim counting As Integer
        Dim outstr As New StringBuilder

        Dim tempresult As New classresult


        ' If the printer connection cannot be opened nothing happens, and the buffer and the form
        ' stay as they were.
        If openprinterconnection() Then
            Dim analysisformats() As Integer
            ' print
            Dim g As Graphics = Me.CreateGraphics
            DrawPopupMessage(g, lang.dialogs(382), stdfont, "")
            g.Dispose()
            ' Saves the shared result so the means written into it below can be undone once
            ' printing ends.
            tempresult.copycontents(result, tempresult)
            ' Takes the non-statistical fields, such as scale and date, from the first buffered
            ' measurement, then replaces the averaged fields with the means.
            result.copycontents(statresults.measurement(0), result)
            result.reading = mean(0)
            result.temp(0) = mean(1)
            result.od = mean(2)
            If (methods.selectedmethod.scaleequation = 104) Then
                result.eqconsts(3) = mean(3)
                result.eqconsts(0) = mean(4)
            End If

            checklimits()
            'print header and date line
            If config.record.printer = 3 Then
                pdfoutput.multiheader()
                pdfoutput.outputcompactresultheader("", methods.selectedmethod.scaleequation, True)
            Else
                print24columnheader(False, True)
                sendstringtoprinter("Results ----------------\r\n", 255)
            End If

            For counting = 0 To statresults.count - 1
                If config.record.printer = 3 Then
                    If counting = 0 Then
                        ' The file name comes from result.datenum, which now holds the first
                        ' buffered measurement's value.
                        pdfoutput.filename = pdfoutput.createfilename(result.datenum)
                    End If
                    pdfoutput.outputsingleresultcompact(statresults.measurement(counting), False, methods.selectedmethod.scaleequation)
                Else
                    ' Each compact line is built into the shared outstr builder, which the
                    ' analysis section below also appends to.
                    printoutdatacompact(outstr, statresults.measurement(counting).time, statresults.measurement(counting).vdate, statresults.measurement(counting).selectedscale, statresults.measurement(counting).stabstatus, statresults.measurement(counting).reading, statresults.measurement(counting).numformat, statresults.measurement(counting).temp(0))
                End If
            Next
            If config.record.printer = 3 Then
                ' The averaged result is written as a final row, with its flag set to True to mark
                ' it apart from the individual measurements.
                pdfoutput.outputsingleresultcompact(result, True, methods.selectedmethod.scaleequation)
                ' If less than three line spacings plus 10 mm of page remain, a new page is
                ' started and the column header repeated so the analysis block is not split.
                If pdfoutput.currY > pdfoutput.pageHeight - pdfoutput.pageTopMargin - (10 * pdfoutput.toMM) - pdfoutput.pageLineSpacing * 3 Then
                    pdfoutput.newpage()
                    pdfoutput.outputcompactresultheader("", methods.selectedmethod.scaleequation, False)
                End If
                ' Holds one number format per statistic, in the same order as the statistics
                ' arrays passed next.
                analysisformats = New Integer() {statresults.measurement(0).numformat, 19, 19, 35, statresults.measurement(0).numformat}
                pdfoutput.outputanalysis(statresults.count, analysisformats, mean, min, max, spread, stddev, methods.selectedmethod.scaleequation, False, False)
                pdfoutput.outputfooters(Now)
                pdfoutput.outputfinished()
            Else
                'calculate statistics and print
                For counting = 0 To 1
                    ' calculate lines into outstr
                    If counting = 0 Then
                        outstr.AppendFormat("Analysis ({0}) ----------\r\n", statresults.measurement(0).selectedscale)
                        ndec = statresults.measurement(0).numformat
                    Else
                        outstr.AppendFormat("Analysis ('C) ----------\r\n")
                        ndec = 19
                    End If
                    ' outstr is passed both as the builder and as a snapshot of its text taken at
                    ' the time of the call.
                    printanalysisdata(config.record.printer, outstr, statresults.count, outstr.ToString, ndec, mean(counting), min(counting), max(counting), spread(counting), stddev(counting))
                Next
                ' With the Zebra option set, no trailing blank lines or form feed are sent;
                ' otherwise they are, and a network printer (setting 4) has its connection closed
                ' afterwards.
                If config.service.usezebraprinter <> 0 Then
                Else
                    sendstringtoprinter("\r\n\r\n", 255)
                    sendformfeedtoprinter(config.record.printer)
                    If config.record.printer = 4 Then
                        closenetworkprinterconnection()
                    End If
                End If
            End If

            ' Restores the shared result saved before printing, so the rest of the program does
            ' not see the means.
            tempresult.copycontents(tempresult, result)

            ' The buffer is emptied after a print, so the next statistics session starts with the
            ' next result.
            statresults.count = 0
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'enter result
        If statresults.count < 10 Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub


    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' MouseDown only changes the colour; the action runs on release, for mouse and keyboard
        ' alike.
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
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
        drawbutton(lang.keyrefs(9), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(33), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        ' The label is left off when the buffer is full, matching the guard in picboxSoftD_Click.
        If statresults.count < 10 Then
            drawbutton(lang.keyrefs(22), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If

    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, lang.names(143))
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim fg As Graphics
        fg = e.Graphics
        fg.Clear(Me.BackColor)
        drawmenuframe(fg, True)

        ' batch
        fg.DrawString(lang.names(70), stdfontbold, stdbrushblack, 13, 45)
        Dim batchstring As String
        ' The batch shown is taken from the first buffered measurement, and only while the GLP
        ' batch option is on.
        If config.glp.batch <> 0 Then
            batchstring = statresults.measurement(0).batch
        Else
            batchstring = "-"
        End If
        fg.DrawString(batchstring, stdfont, stdbrushblack, 114, 45)
        fg.DrawString(lang.dialogs(133), stdnarrowfont, stdbrushblack, 27, 72)
        fg.DrawString(statresults.count.ToString, stdnarrowfont, stdbrushblack, 197, 72)
        fg.DrawString(lang.names(144) & statresults.measurement(0).selectedscale, stdfontbold, stdbrushblack, 13, 119)
        fg.DrawString(lang.names(117), stdnarrowfont, stdbrushblack, 27, 146)
        fg.DrawString(lang.names(115), stdnarrowfont, stdbrushblack, 27, 173)
        fg.DrawString(lang.names(124), stdnarrowfont, stdbrushblack, 27, 200)
        fg.DrawString(lang.names(118), stdnarrowfont, stdbrushblack, 236, 146)
        fg.DrawString(lang.names(116), stdnarrowfont, stdbrushblack, 236, 173)
        ' Values are formatted with the current result's numformat, not with the format stored in
        ' the buffered measurements.
        fg.DrawString(formatreading(mean(0), result.numformat), stdnarrowfont, stdbrushblack, 135, 146)
        fg.DrawString(formatreading(min(0), result.numformat), stdnarrowfont, stdbrushblack, 135, 173)
        fg.DrawString(formatreading(spread(0), result.numformat), stdnarrowfont, stdbrushblack, 135, 200)
        ' The standard deviation is only shown for two or more entries, since setuptext does not
        ' compute it for a single entry.
        If statresults.count > 1 Then
            fg.DrawString(formatreading(stddev(0), result.numformat + 16), stdnarrowfont, stdbrushblack, 371, 146)
        Else
            fg.DrawString("-", stdnarrowfont, stdbrushblack, 371, 146)
        End If
        fg.DrawString(formatreading(max(0), result.numformat), stdnarrowfont, stdbrushblack, 371, 173)

    End Sub

End Class
