''' <summary>
''' Shows the last zero and span calibration dates and details, and prints or exports them as a
''' signed calibration report. Four picture boxes act as soft keys A to D. Key presses are routed
''' onto their mouse-down and mouse-up handlers, and each mouse-up runs the matching click routine.
''' Captions are set when the form gains focus, and a timer redraws the header. Key A closes the
''' form with Cancel, B and C do nothing, and D sends the report to a PDF file or a printer
''' connection, then shows a confirmation popup.
''' </summary>
Public Class MenuCalibrationReport

    ''' <summary>
    ''' One bitmap lasts for the form's lifetime and is redrawn in place on every header timer tick.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Public datamode As Byte
    ''' <summary>
    ''' Holds five elements, indexes 0 to 4. Index 3 doubles as the print switch: an empty caption
    ''' makes picboxSoftD_Click do nothing.
    ''' </summary>
    Dim softkeycaption(4) As String
    ''' <summary>
    ''' When True, the next key release only clears this flag, and no mouse-up or click fires for
    ''' it. Nothing in this class sets it True, but it is public.
    ''' </summary>
    Public buttonheld As Boolean

    '---------------------------------------------------------------------------------
    Private Sub MenuCalibrationInfo_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus

        Dim g As Graphics = Me.CreateGraphics()

        Me.BackColor = backgroundcolour
        softkeycaption(0) = lang.keyrefs(1)
        ' The print key is blanked in record modes 0 and 2 or with no printer configured. VB's Or
        ' evaluates all three tests, which is harmless here.
        If config.record.mode = 0 Or config.record.mode = 2 Or config.record.printer = enumprinterdevice.none Then
            softkeycaption(3) = ""
        Else
            softkeycaption(3) = lang.keyrefs(33)
        End If
        g.Dispose()

    End Sub

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim g As Graphics = Me.CreateGraphics

        ' Positions the soft keys, title and header box before the form first paints.
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Clear(Color.MidnightBlue)
        g.Dispose()

        ' Draws the header at once, so it shows before the first timer interval elapses.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' The picture box handlers ignore position and button, so these synthetic arguments at 0,0
        ' are enough.
        Dim fakemouseargs As New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' Key-down only recolours the button. The action runs on key-up, through the matching
        ' MouseUp handler.
        Select Case e.KeyCode

            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, fakemouseargs)

            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, fakemouseargs)

            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, fakemouseargs)

            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, fakemouseargs)

        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        Dim fakemouseargs As New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        If buttonheld = False Then
            Select Case e.KeyCode

                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, fakemouseargs)

                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, fakemouseargs)

                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, fakemouseargs)

                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, fakemouseargs)

            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The timer is stopped before DialogResult is set, because setting it closes a modal form
        ' and the header should stop redrawing.
        timerUpdateHeader.Enabled = False
        DialogResult = Windows.Forms.DialogResult.Cancel

    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ' ----------------------------------------
    ' Print
    ' ----------------------------------------

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The time is captured once, so the printed timestamp does not drift while output is sent.
        Dim whendone As DateTime = Now
        Dim sb As New System.Text.StringBuilder
        Dim whendonestr As String
        Dim lastspandetails As String
        Dim g As Graphics
        Dim success As Boolean = True

        ' A static flag keeps its value across calls. It blocks a second print from starting while
        ' one is in progress, for example from a repeated Enter key.
        Static updating As Boolean = False
        If Not updating Then
            updating = True

            If softkeycaption(3) <> "" Then
                g = Me.CreateGraphics
                ' The "working" popup is drawn straight onto the form. The Refresh after output
                ' repaints over it.
                DrawPopupMessage(g, lang.dialogsnext(243, 1), stdfont, "")
                g.Dispose()
                '========================================================================================
                If config.record.printer = enumprinterdevice.pdf417 Then
                    ' The file is named serial_yyMMdd_HHmmss_CalibReport.pdf in the user folder.
                    ' The returned value decides whether the confirmation appears.
                    success = pdfoutput.outputcalibreport("\SDMemory\PRILATEC\User\", instrument.serialno + "_" + Now.ToString("yyMMdd_HHmmss") + "_CalibReport.pdf")

                Else
                    If colourandconnect.openprinterconnection() Then
                        ' VB does not interpret \r\n escapes, so these four literal characters
                        ' reach sendstringtoprinter. Line breaks depend on how that routine
                        ' handles them.
                        sendstringtoprinter(" " & "\r\n", 255)
                        sendstringtoprinter("Calibration Report" & "\r\n", 255)
                        sendstringtoprinter("------------------" & "\r\n", 255)
                        ' The date uses the configured format, and the time is always 24-hour
                        ' HH:mm.
                        whendonestr = whendone.ToString(config.datetime.currentdateformat) & " " + whendone.ToString("HH:mm")
                        sb.AppendFormat("Printed {0}" & "\r\n\r\n", whendonestr)
                        sendstringtoprinter(sb.ToString, 255)
                        ' Clearing the builder after each send is needed; otherwise the next
                        ' AppendFormat would resend all earlier text.
                        sb.Length = 0
                        sb.AppendFormat("{0} Serial No {1}" & "\r\n\r\n", instrument.model, instrument.serialno)
                        sendstringtoprinter(sb.ToString, 255)
                        sb.Length = 0

                        ' last zero
                        sendstringtoprinter("Last Zero:" & "\r\n", 255)
                        sendstringtoprinter(" Date:" & "\r\n", 255)
                        sb.AppendFormat("  {0}" & "\r\n\r\n", config.datetime.datestrformat(optics.calib.current.lastzerodate))
                        sendstringtoprinter(sb.ToString, 255)
                        sb.Length = 0

                        ' last span
                        sendstringtoprinter("Last Span:" & "\r\n", 255)
                        sendstringtoprinter(" Date:" & "\r\n", 255)
                        sb.AppendFormat("  {0}" & "\r\n", config.datetime.datestrformat(optics.calib.current.lastspandate))
                        sendstringtoprinter(sb.ToString, 255)
                        sb.Length = 0

                        sendstringtoprinter(" Details:" & "\r\n", 255)
                        lastspandetails = optics.calib.current.lastspandetails

                        ' Long span details are split before the first "(" onto an indented second
                        ' line. For example, "Span gas 2.00% CO2 (ok)" has 23 characters, so it
                        ' prints as "Span gas 2.00% CO2 " and then "(ok)". Strings of 22
                        ' characters or fewer, or strings without "(", print unchanged.
                        If lastspandetails.Length > 22 Then
                            If lastspandetails.Contains("(") Then
                                lastspandetails = lastspandetails.Substring(0, lastspandetails.IndexOf("(")) & "\r\n  " & lastspandetails.Substring(lastspandetails.IndexOf("("))
                            End If

                        End If

                        sb.AppendFormat("  {0}" & "\r\n\r\n", lastspandetails)
                        sendstringtoprinter(sb.ToString, 255)
                        sb.Length = 0

                        ' end section
                        sendstringtoprinter("Signed:" & "\r\n\r\n\r\n", 255)
                        sendstringtoprinter("   ................." & "\r\n\r\n", 255)
                        sendstringtoprinter("Date:" & "\r\n\r\n", 255)
                        sendstringtoprinter("   ................." & "\r\n\r\n", 255)

                        ' Zebra printers get no extra blank lines before the form feed; other
                        ' printers get two.
                        If config.service.usezebraprinter Then
                        Else
                            sendstringtoprinter("\r\n\r\n", 255)
                        End If

                        'form feed
                        sendformfeedtoprinter(config.record.printer)
                        ' Only network connections are closed here. Other printer types are left
                        ' as openprinterconnection set them.
                        If config.record.printer = enumprinterdevice.network Then
                            closenetworkprinterconnection()
                        End If
                    Else
                        success = False
                    End If
                End If
                '=========================================================================================

                If success Then
                    ' The confirmation appears only when the PDF export reported success or the
                    ' printer connection opened.
                    msgpopup.showdialog(lang.dialogs(110), lang.dialogs(431), lang.keyrefsmuli(1, 0, 0, 16), 2, False, False, False, False, False)
                End If

                ' Repaints the form, which clears the working popup drawn earlier.
                Me.Refresh()
            End If
            updating = False

        End If
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' Restores the up colour first, then runs the click action, so actions happen on release.
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Key A draws lang.keyrefs(1) directly, the same text that GotFocus stores in
        ' softkeycaption(0).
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
        drawbutton(softkeycaption(1), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(softkeycaption(2), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(softkeycaption(3), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    '-----------------------------------------------------------------------------------
    'Draw the header

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The header title, lang.dialogs(110), is the same string used as the print confirmation's
        ' title.
        drawHeader(headerbitmap, lang.dialogs(110))
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    '---------------------------------------------------------------------------------
    ' Paint events

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        Dim g As Graphics

        g = e.Graphics
        drawmenuframe(g, True)

        g.DrawString(lang.names(6), stdfontbold, stdbrushblack, 21, 44)

        Using rulepen As New Pen(Color.Black)
            ' The rule starts 8 px past the bold heading's measured width and ends 21 px from the
            ' right edge. For a heading 100 px wide, it runs from x 129 to screenwidth - 21 at y
            ' 57.
            g.DrawLine(rulepen, 21 + stringwidth(lang.names(6), stdfontbold, g) + 8, 57, screenwidth - 21, 57)
        End Using

        ' Zero date and details are indented to x 83, with the details 31 px below the date.
        g.DrawString(config.datetime.datestrformat(optics.calib.current.lastzerodate), stdfont, stdbrushblack, 83, 70)
        g.DrawString(optics.calib.current.lastzerodetails, stdfont, stdbrushblack, 83, 101)

        ' The span section repeats the zero section's layout 92 px lower: heading 44 to 136, rule
        ' 57 to 149, date 70 to 163, details 101 to 194.
        g.DrawString(lang.names(7), stdfontbold, stdbrushblack, 21, 136)

        Using rulepen As New Pen(Color.Black)
            g.DrawLine(rulepen, 21 + stringwidth(lang.names(7), stdfontbold, g) + 8, 149, screenwidth - 21, 149)
        End Using

        g.DrawString(config.datetime.datestrformat(optics.calib.current.lastspandate), stdfont, stdbrushblack, 83, 163)
        ' On screen the span details are drawn unsplit, unlike the printed report.
        g.DrawString(optics.calib.current.lastspandetails, stdfont, stdbrushblack, 83, 194)

    End Sub

    '-----------------------------------------------------------------

End Class
