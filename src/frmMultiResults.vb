''' <summary>
''' Records a series of readings at a fixed interval, shows the newest three on screen and, when
''' recording ends, prints or saves summary statistics. On load the counters are reset, both timers
''' start and one reading is taken at once; each timerRecord tick then copies the global result into
''' a new classresult and adds it to the running sums, minimum and maximum. Each reading is also
''' printed on roll paper, or kept in the list for a PDF, and optionally sent as a LIMS record.
''' Recording ends when the set duration is used up, when the PDF list reaches its limit, or when
''' soft key D is pressed; calcstats must run before outputstats, which reads the arrays it fills.
''' </summary>
Public Class frmMultiResults
    ''' <summary>
    ''' Redrawn on every header tick and assigned again to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As Bitmap = New Bitmap(480, headerheight)
    ''' <summary>
    ''' Runs from load and is never reset, so it gives total recording time for the progress text
    ''' and the end-of-duration test.
    ''' </summary>
    Dim swDuration As Stopwatch
    ''' <summary>
    ''' Restarted on each record tick; updateProgress subtracts it from the interval to show the
    ''' countdown to the next reading.
    ''' </summary>
    Dim swInterval As Stopwatch

    Dim WithEvents timerRecord As Timer = New Timer
    Dim usbfilename As String = ""
    ''' <summary>
    ''' Stays at Nothing until the first reading is stored; the record tick uses that to print the
    ''' roll header only once, and it later names the PDF file.
    ''' </summary>
    Dim dateFirstResult As Date
    Dim stopped As Boolean = False
    ''' <summary>
    ''' When PDF output is selected the list keeps every reading, so recording is stopped once this
    ''' many are held.
    ''' </summary>
    Const PDFLIMIT As Integer = 500
    Dim pdflimitreached As Boolean = False

    Dim yinc As Integer = 28
    Dim xpadding As Integer = 8
    Dim ypadding As Integer = 8
    Dim xoffset As Integer = 32
    ''' <summary>
    ''' Four equal columns across the screen between the side margins; for a width of 480, (480 -
    ''' 64) / 4 = 104 gives 32, 136, 240 and 344.
    ''' </summary>
    Dim colA As Integer = xoffset + ((screenwidth - xoffset * 2) / 4) * 0
    Dim colB As Integer = xoffset + ((screenwidth - xoffset * 2) / 4) * 1
    Dim colC As Integer = xoffset + ((screenwidth - xoffset * 2) / 4) * 2
    Dim colD As Integer = xoffset + ((screenwidth - xoffset * 2) / 4) * 3


    ''' <summary>
    ''' For roll printers the list is trimmed to the newest three readings; for PDF it keeps every
    ''' reading for the report.
    ''' </summary>
    Dim lastResults As New List(Of classresult)
    ''' <summary>
    ''' Counts every reading taken, including those trimmed from lastResults, so the statistics
    ''' cover the whole run.
    ''' </summary>
    Dim noofresults As Long

    ''' <summary>
    ''' Index 0 holds the reading, 1 the temperature and 2 the OD; sumx and sumx2 are the running
    ''' sum and sum of squares that calcstats turns into mean and standard deviation.
    ''' </summary>
    Dim sumx(3) As Double
    Dim sumx2(3) As Double
    Dim min(3) As Double
    Dim max(3) As Double
    Dim mean(3) As Double
    Dim spread(3) As Double
    Dim stddev(3) As Double
    Dim x As Double  'used in loop to add up results
    Public buttonheld As Boolean

#Region "Form Control"
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim g As Graphics = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()

        Me.BackColor = backgroundcolour
        labTitle.Text = lang.names(145) 'multiple record

        'Timer_tick things (_tick procedures called at form load)
        'Code for the Timer_tick procedures
        'other procedures to initialse the form
        dateFirstResult = Nothing
        usbfilename = ""
        stopped = False
        pdflimitreached = False
        lastResults.Clear()
        noofresults = 0
        For i = 0 To 2
            sumx(i) = 0
            sumx2(i) = 0
        Next
        ' The interval setting is in seconds, so 10 becomes a tick every 10000 ms.
        timerRecord.Interval = config.record.multiinterval * 1000
        timerRecord.Enabled = True
        swDuration = Stopwatch.StartNew
        swInterval = Stopwatch.StartNew
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

        ' Takes the first reading straight away instead of waiting one full interval.
        timerRecord_Tick() 'call to record a reading immediately, to get thread to do it.

    End Sub

    Private Sub timerRecord_Tick() Handles timerRecord.Tick
        ' A tick that arrives while an earlier one is still running skips all recording, though it
        ' still restarts the interval stopwatch.
        Static busy As Boolean = False
        swInterval.Reset()
        swInterval.Start()
        If Not busy Then
            busy = True
            Dim lastreadingresult As New classresult
            ' Takes a copy of the global result so that later readings do not change the stored
            ' one.
            result.copycontents(result, lastreadingresult)
            lastResults.Add(lastreadingresult)
            noofresults += 1
            'if more than 1 record stored keep min max and sum process, otherwise make min and max the same values as first reading
            For i = 0 To 2
                If i = 0 Then
                    ' Each value is turned into text in its display format and assigned back to a
                    ' Double, so the statistics use the rounded value; a temperature of 21.46
                    ' becomes "21.5" and then 21.5.
                    x = lastreadingresult.reading.ToString(dformToStringFormat(lastreadingresult.numformat))
                ElseIf i = 1 Then
                    x = lastreadingresult.temp(0).ToString("0.0")
                ElseIf i = 2 Then
                    x = lastreadingresult.od.ToString("0.0")
                End If
                sumx(i) += x
                sumx2(i) += x ^ 2
                ' On the first reading min and max both take its value, whatever they held before.
                If noofresults = 1 Or x > max(i) Then
                    max(i) = x
                End If
                If noofresults = 1 Or x < min(i) Then
                    min(i) = x
                End If
            Next

            'limit number of results in list to 3
            If Not config.record.printer = enumprinterdev.printerPDF Then
                If lastResults.Count > 3 Then
                    lastResults.RemoveAt(0)
                End If
            End If

            updateLastResults()

            If Not config.record.printer = enumprinterdev.printerPDF Then
                'update print on standard roll of paper
                If dateFirstResult = Nothing Then
                    print24columnheader(False, False)
                End If
                Dim sb As New System.Text.StringBuilder
                printoutdatacompact(sb,
                                             lastreadingresult.time,
                                             lastreadingresult.vdate,
                                             lastreadingresult.selectedscale,
                                             lastreadingresult.stabstatus,
                                             lastreadingresult.reading,
                                             lastreadingresult.numformat,
                                             lastreadingresult.temp(0))
            End If

            'has LIMS output been selected
            If config.record.limsformat > 0 Then
                'send a result so every record is output (it would be easier to use the frmMeasurementDisplay.outputlimsrecord() function, but then I'd need to mess abount with results class contents again (frmMultiResults.outputlimsresult() does this better) 
                result.copycontents(lastreadingresult, result)
                ' On failure both timers stop and the Abort result closes the dialog; the rest of
                ' this tick still runs.
                If frmMeasurementDisplay.outputlimsresult(usbfilename) = False Then 'measurementdisplay frm has code to send a reading, using the global result class
                    'there has been a problem sending the result to USB, stop recording, display error message and go back to test menu??
                    timerRecord.Enabled = False
                    timerUpdateHeader.Enabled = False
                    Me.DialogResult = Windows.Forms.DialogResult.Abort
                End If
            End If

            ' Set after printing so the header test above sees Nothing only on the first reading.
            If dateFirstResult = Nothing Then
                dateFirstResult = lastreadingresult.datenum
            End If

            If config.record.printer = enumprinterdev.printerPDF Then
                If lastResults.Count >= PDFLIMIT Then
                    pdflimitreached = True
                End If
            End If

            ' Without a duration setting recording runs until the user stops it, unless the PDF
            ' limit is reached.
            If config.record.multiduration > 0 Or pdflimitreached Then
                'if stopwatch reaches the required duration then stop the recording
                If swDuration.Elapsed.TotalSeconds + config.record.multiinterval >
                    config.record.multiduration * 60 + 0.5 Or pdflimitreached Then
                    timerRecord.Enabled = False
                    updateProgress()
                    calcstats()
                    outputstats()
                    ' Repaints soft key D, whose label is shown only while recording.
                    picboxSoftD.Refresh()
                End If
            End If
            busy = False
        End If
    End Sub


    ''' <summary>
    ''' Sends the finished statistics to the configured output; calcstats must already have filled
    ''' the arrays.
    ''' </summary>
    Private Sub outputstats()
        'send created analyis to printer
        Dim dec As Integer

        If config.record.printer = enumprinterdev.printerPDF Then
            Dim g As Graphics = Me.CreateGraphics
            'update message
            DrawPopupMessage(g, lang.names(120), stdfontbold, "") ' "Creating PDF file…")
            g.Dispose()
            ' The PDF gets every stored reading and all the statistic arrays, and its file name
            ' comes from the first reading's date.
            pdfoutput.createmulti(lastResults, mean, min, max, spread, stddev, "", pdfoutput.createfilename(dateFirstResult))
            updateProgress()
            updateLastResults()
        Else

            Dim sb As New System.Text.StringBuilder

            ' Roll output prints two blocks: the reading in its selected scale with its number
            ' format, then the temperature with a fixed format code; OD statistics are not printed
            ' here.
            For scaletype = 0 To 1
                If scaletype = 0 Then 'selected scale
                    ' lastResults(0) is the oldest reading still held, which for roll printers is
                    ' one of the last three.
                    sb.AppendFormat("Analysis ({0}) ----------\r\n", lastResults(0).selectedscale)
                    dec = lastResults(0).numformat
                ElseIf scaletype = 1 Then 'celcius
                    sb.AppendFormat("Analysis ('C) ----------\r\n")
                    dec = 19
                End If
                printanalysisdata(config.record.printer, sb, noofresults, sb.ToString, dec, mean(scaletype), min(scaletype), max(scaletype), spread(scaletype), stddev(scaletype))
            Next

            'send formfeed to serial/network printer
            If config.record.printer = enumprinterdev.printerNetwork Then 'Printer network
                sendformfeedtoprinter(config.record.printer)
                'close connection to network printer
                If config.record.printer = enumprinterdev.printerNetwork Then
                    closenetworkprinterconnection()
                End If
            End If
        End If

    End Sub

#End Region

#Region "Form Keys and Soft Buttons"
    ''' <summary>
    ''' Maps keys to the soft buttons: F1 or Escape to A, F2 or Up to B, F3 or Down to C, F4 or
    ''' Enter to D, sending a left-button mouse event with no position.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim ee As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, ee)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, ee)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, ee)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, ee)
        End Select

    End Sub
    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim ee As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' When buttonheld has been set elsewhere, one key release is swallowed and the flag
        ' cleared, so no click happens for it.
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, ee)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, ee)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, ee)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, ee)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Leaves the screen without making a report; if a network printer is still recording, the
    ''' paper is fed and the connection closed first.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If timerRecord.Enabled = True Then
            'send formfeed to serial/network printer
            If config.record.printer = enumprinterdev.printerNetwork Then 'Printer network 
                sendformfeedtoprinter(config.record.printer)
                'close connection to network printer
                If config.record.printer = enumprinterdev.printerNetwork Then
                    closenetworkprinterconnection()
                End If
            End If
        End If

        timerUpdateHeader.Enabled = False
        timerRecord.Enabled = False
        ' Setting DialogResult closes the modal form and hands Cancel to the caller.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Exit Sub
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Stops recording by hand and produces the report from the readings so far; the stopped flag
    ''' makes the progress line read "Stopped" rather than "Complete".
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If timerRecord.Enabled Then
            timerRecord.Enabled = False
            stopped = True
            'label text updated in progress update
            calcstats()
            outputstats()
            ' Called directly so the progress text changes at once rather than on the next header
            ' tick.
            timerUpdateHeader_Tick(Nothing, Nothing)
        End If
    End Sub


    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Key releases reach this through menu_KeyUp, so the click runs for both mouse and keyboard.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        'refresh the picturebox when button is "unclicked" to clear side of button overwritten by letter
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        Dim softkeylabel As String
        softkeylabel = lang.keyrefs(1)
        drawbutton(softkeylabel, e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        'refresh the picturebox when button is "unclicked" to clear side of button overwritten by letter
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)

    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        Dim softkeylabel As String = ""

        drawbutton(softkeylabel, e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        'refresh the picturebox when button is "unclicked" to clear side of button overwritten by letter
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        Dim softkeylabel As String = ""

        drawbutton(softkeylabel, e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        'refresh the picturebox when button is "unclicked" to clear side of button overwritten by letter
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        Dim softkeylabel As String = ""

        ' The label is drawn only while recording, because pressing D has no effect once recording
        ' has ended.
        If timerRecord.Enabled Then
            softkeylabel = lang.keyrefs(25)
        End If

        drawbutton(softkeylabel, e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

#End Region

    ''' <summary>
    ''' Also called directly from load and after a manual stop to refresh the header and progress
    ''' lines at once.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
        updateProgress()
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        drawmenuframe(e.Graphics, True)

        ' Text drawn with CreateGraphics is not kept by the form; a repaint clears it, so it is
        ' redrawn here as well as from the header tick and each new reading.
        If lastResults.Count > 0 Then
            'paint event fired, update any text etc.
            'in documentation redraw event fired when form becomes visible
            updateProgress()
            updateLastResults()
        End If
    End Sub

    ''' <summary>
    ''' Clears a band two rows high below the header and draws the state of the recording: elapsed
    ''' time and countdown while recording, otherwise why it ended.
    ''' </summary>
    Private Sub updateProgress()
        Dim ts As TimeSpan
        Dim ktext As String = ""
        Dim midlevel As Integer

        Dim g As Graphics = Me.CreateGraphics
        midlevel = headerheight + 8
        Using bgbrush As New SolidBrush(backgroundcolour)
            g.FillRectangle(bgbrush, 0, midlevel, screenwidth, yinc * 2)
        End Using

        g.DrawString(lang.names(333), stdfont, stdbrushblack, CType(colA, Single), CType(midlevel, Single))

        If timerRecord.Enabled Then
            ts = swDuration.Elapsed
            ' With no duration the time is m:ss under an hour and h:mm:ss after, so 125 s gives
            ' "2:05" and 3725 s gives "1:02:05"; with a duration it is always minutes and seconds
            ' followed by the total minutes.
            If config.record.multiduration = 0 Then
                If ts.TotalHours < 1 Then
                    ktext = Math.Floor(ts.TotalSeconds / 60).ToString("0") & ":" & ts.Seconds.ToString("00") & lang.names(336)
                Else
                    ktext = Math.Floor(ts.TotalSeconds / 3600).ToString("0") & ":" & ts.Minutes.ToString("00") & ":" & ts.Seconds.ToString("00") & lang.names(338)
                End If
            Else
                ktext = Math.Floor(ts.TotalSeconds / 60).ToString("0") & ":" & ts.Seconds.ToString("00") & lang.names(88) & config.record.multiduration.ToString & lang.names(336)
            End If

            g.DrawString(ktext, stdfont, stdbrushblack, CType(colB, Single), CType(midlevel, Single))
            Dim sb As New System.Text.StringBuilder
            ' Seconds to the next reading, rounded; with a 10 s interval and 3.6 s gone this shows
            ' 6.
            sb.AppendFormat(lang.dialogsnext(578, 1), (config.record.multiinterval - swInterval.Elapsed.TotalSeconds).ToString("0"))
            g.DrawString(sb.ToString, stdfont, stdbrushblack, CType(colB, Single), CType(midlevel + yinc, Single))
        Else
            ' The PDF limit takes priority over a manual stop when choosing the message.
            If pdflimitreached Then
                ktext = lang.dialogs(580) 'PDF page limit of 500 reached
            ElseIf stopped Then
                ktext = lang.names(334) 'Stopped
            Else
                ktext = lang.names(335) 'Complete
            End If
            g.DrawString(ktext, stdfont, stdbrushblack, CType(colB, Single), CType(midlevel, Single))
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Redraws the results table from row 110 down to the footer: a header row, a rule under it,
    ''' three column dividers four rows high and up to three readings.
    ''' </summary>
    Private Sub updateLastResults()
        Dim g As Graphics
        Dim noofresultsshown As Integer
        Dim YT As Integer = 110

        g = Me.CreateGraphics
        Using bgbrush As New SolidBrush(backgroundcolour)
            g.FillRectangle(bgbrush, 0, YT, screenwidth, screenheight - YT - footerheight - 8)
        End Using

        g.DrawLine(stdpen, xoffset, YT + yinc + ypadding - 6, screenwidth - xoffset, YT + yinc + ypadding - 6)

        g.DrawLine(stdpen, colB, YT, colB, YT + yinc * 4)
        g.DrawLine(stdpen, colC, YT, colC, YT + yinc * 4)
        g.DrawLine(stdpen, colD, YT, colD, YT + yinc * 4)

        ' Colons, both ASCII and full-width, are trimmed from the time and temperature labels,
        ' which are used with them elsewhere.
        g.DrawString(lang.names(89).Trim(CChar(":"), CChar("：")), stdfont, stdbrushblack, colA + xpadding, YT) 'time
        g.DrawString(lang.names(17), stdfont, stdbrushblack, colB + xpadding, YT) 'result
        g.DrawString(lang.names(91).Trim(CChar(":"), CChar("：")), stdfont, stdbrushblack, colC + xpadding, YT) 'temp
        g.DrawString(lang.names(212), stdfont, stdbrushblack, colD + xpadding, YT) 'OD

        noofresultsshown = lastResults.Count
        If noofresultsshown > 3 Then
            noofresultsshown = 3
        End If
        ' Rows are newest first: row 0 reads the last list element, so with five readings held
        ' rows show elements 4, 3 and 2.
        For i = 0 To noofresultsshown - 1
            Dim ff(3) As String
            ff(0) = lastResults(lastResults.Count - i - 1).time
            ff(1) = lastResults(lastResults.Count - i - 1).formattedreading
            ff(2) = lastResults(lastResults.Count - i - 1).temp(0).ToString("0.0")
            ff(3) = lastResults(lastResults.Count - i - 1).od.ToString("0.0")

            g.DrawString(ff(0), stdfont, stdbrushblack, CType(colA + xpadding, Single), CType(yinc * (i + 1) + YT + ypadding, Single))
            g.DrawString(ff(1), stdfont, stdbrushblack, CType(colB + xpadding, Single), CType(yinc * (i + 1) + YT + ypadding, Single))
            g.DrawString(ff(2), stdfont, stdbrushblack, CType(colC + xpadding, Single), CType(yinc * (i + 1) + YT + ypadding, Single))
            g.DrawString(ff(3), stdfont, stdbrushblack, CType(colD + xpadding, Single), CType(yinc * (i + 1) + YT + ypadding, Single))
        Next

        g.Dispose()

    End Sub

    ''' <summary>
    ''' Mean is the sum over the count; spread is max minus min.
    ''' </summary>
    Private Sub calcstats()
        For i = 0 To 2
            mean(i) = sumx(i) / noofresults
            spread(i) = max(i) - min(i)
            If noofresults > 1 Then
                ' Sample standard deviation from the running sums, sqrt((n Σx² − (Σx)²) /
                ' (n(n−1))); for 1, 2 and 3, n = 3, Σx = 6 and Σx² = 14 give (42 − 36) / 6 = 1, so
                ' 1. With one reading this is skipped and the value stays as it was.
                stddev(i) = Math.Sqrt((noofresults * sumx2(i) - sumx(i) ^ 2) / (noofresults * (noofresults - 1)))
                ' Rounding can leave the numerator slightly below zero when all readings are
                ' equal, making the root NaN; that case is reported as 0.
                If Double.IsNaN(stddev(i)) Then
                    stddev(i) = 0
                End If
            End If
        Next
    End Sub

End Class
