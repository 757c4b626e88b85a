''' <summary>
''' Shows a read-only information screen whose content depends on datamode: software versions,
''' hardware identity or network settings. The caller sets datamode before the form loads, and Load
''' then picks the title, resets page to 0 and starts the header timer. drawPage renders the body
''' into an off-screen bitmap from the form's Paint handler and, in network mode only, on every
''' timer tick so the DHCP and address values stay current. Keys are mapped onto the four soft
''' buttons: key-down only recolours a button, while key-up restores its colour and runs its click
''' action, so actions happen on release.
''' </summary>
Public Class MenuHelpInfoData
    ''' <summary>
    ''' Selects the content and must be set before Load runs. A value other than the three constants
    ''' gets the Network title, but drawPage then draws only the cleared background.
    ''' </summary>
    Public datamode As Byte
    Public Const DATAMODE_SOFTWARE As Byte = 0
    Public Const DATAMODE_HARDWARE As Byte = 1
    Public Const DATAMODE_NETWORK As Byte = 2

    ''' <summary>
    ''' Used only in software mode: 0 shows the five version rows and 1 shows the TEC driver row.
    ''' Load resets it to 0, and only the D button moves it to 1.
    ''' </summary>
    Public page As Byte

    ''' <summary>
    ''' Reused for every header redraw: 480 pixels wide, headerheight tall, and handed to
    ''' picboxHeaderInfo as its image on each tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)

    ''' <summary>
    ''' When True, the next key release runs no button action and only clears this flag.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim g As Graphics = Me.CreateGraphics

        'Call sub procedure of a standard invocation of the position of all graphical objects on 
        'the display at startup
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)

        ' This clear uses a temporary graphics object that is disposed straight away; the lasting
        ' colour comes from BackColor below.
        g.Clear(Color.MidnightBlue)
        g.Dispose()
        ' use default background color
        Me.BackColor = backgroundcolour

        ' Any value other than 0 or 1 falls through to the Network title.
        If datamode = DATAMODE_SOFTWARE Then
            labTitle.Text = "Software"
        ElseIf datamode = DATAMODE_HARDWARE Then
            labTitle.Text = "Hardware"
        Else
            labTitle.Text = "Network"
        End If

        page = 0

        ' Called directly once so the header is drawn before the timer's first interval elapses.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A synthetic left-button event lets the keys reuse the mouse handlers, which do not read
        ' its coordinates.
        Dim evt As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, evt)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, evt)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, evt)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, evt)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim evt As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' Key-up is what triggers the click, so a swallowed release leaves the button in its
        ' pressed colour.
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, evt)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, evt)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, evt)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, evt)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'go back to previous screen
        timerUpdateHeader.Enabled = False
        ' The timer is stopped before the result is set, so no header or network redraw runs after
        ' the dialog closes.
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Software created graphic buttons on display
        ' Can be used as for other actions
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Uses the same three conditions as the D button's Paint, so the action only works while
        ' its caption is shown. Refresh makes Paint call drawPage again with page 1.
        If datamode = DATAMODE_SOFTWARE And instrument.usepeltier And page = 0 Then
            '' change pages
            page = 1
            Me.Refresh()
        End If
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' The colour is restored before the click runs, so the button looks released even when the
        ' click ends the dialog.
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        ' B and C have no action, so they are drawn with an empty caption.
        Dim E_Caption As String = ""
        drawbutton(E_Caption, e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        Dim E_Caption As String = ""
        drawbutton(E_Caption, e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        ' Outside software page 0 with a Peltier unit, nothing is drawn here, so the D button
        ' shows no caption.
        If datamode = DATAMODE_SOFTWARE And instrument.usepeltier <> 0 And page = 0 Then
            drawbutton(lang.keyrefs(22), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
        End If
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Updates the header
        ' used internally
        ' called when the timer is enabled so updating the current display time of the instrument from the clock

        Dim g As Graphics

        ' The header is rebuilt from the current title on every tick, and the picture box is
        ' pointed at the same reused bitmap.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap

        ' Only network data can change while the form is open, so only this mode repaints the body
        ' on the timer. It draws straight onto the form surface, outside the Paint event.
        If datamode = DATAMODE_NETWORK Then
            Dim bm As Bitmap
            g = Me.CreateGraphics

            ' The body height leaves room for the header, the footer and a 4-pixel gap on each
            ' side, and drawing at headerheight + 4 places it between them.
            bm = New Bitmap(screenwidth, screenheight - headerheight - footerheight - 4 - 4)

            Dim gbm As Graphics = Graphics.FromImage(bm)
            drawPage(gbm)
            g.DrawImage(bm, 0, headerheight + 4)

            gbm.Dispose()
            bm.Dispose()
            g.Dispose()

        End If
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint


        Dim bm As Bitmap
        Dim g As Graphics = e.Graphics

        ' The frame is drawn first, and the body bitmap then covers the area between header and
        ' footer.
        drawmenuframe(e.Graphics, True)

        bm = New Bitmap(screenwidth, screenheight - headerheight - footerheight - 4 - 4)

        Dim gbm As Graphics = Graphics.FromImage(bm)
        drawPage(gbm)
        g.DrawImage(bm, 0, headerheight + 4)

        gbm.Dispose()
        bm.Dispose()
    End Sub

    Private Sub drawVersionData(ByVal g As Graphics, ByVal y As Integer, ByVal caption As String, ByVal codeno As String, Optional ByVal version As String = "")
        ' The code number is drawn into a box from x 225, 223 pixels wide, so long or multi-line
        ' values wrap there, while the caption starts at x 24.
        Dim reccodeno As New RectangleF(225, y, 223, screenheight)
        g.DrawString(caption, stdfont, stdbrushblack, 24, y)
        g.DrawString(codeno, stdfont, stdbrushblack, reccodeno, New StringFormat)
        ' An empty version string skips the revision text. Otherwise it is placed 10 pixels after
        ' the measured width of the code number, 8 pixels lower and in the smaller font.
        If version <> "" Then
            Dim sz As SizeF = g.MeasureString(codeno, stdfont)
            g.DrawString(version, stdsmallfont, stdbrushblack, 225 + sz.Width + 10, y + 8)
        End If
    End Sub

    Private Sub drawPage(ByRef g As Graphics)
        ' Names of screens
        ' only used internally and only once
        Dim step_y As Integer = 38
        ' Rows are 38 pixels apart from y 3, so the five software rows start at 3, 41, 79, 117 and
        ' 155.
        Dim obdarex_y As Integer = 3

        g.Clear(backgroundcolour)

        If datamode = DATAMODE_SOFTWARE Then
            If page = 0 Then
                ' Application, hardware driver and platform rows carry a revision; the keypad
                ' driver row has none.
                drawVersionData(g, obdarex_y, "Application:", instrument.softwareinfo.application.outputcodever, "Rev. " & instrument.softwareinfo.application.outputrev)
                obdarex_y += step_y
                drawVersionData(g, obdarex_y, "Hardware Driver:", instrument.softwareinfo.hardware.outputcodever, "Rev. " & instrument.softwareinfo.hardware.outputrev)
                obdarex_y += step_y
                drawVersionData(g, obdarex_y, "Keypad Driver:", instrument.softwareinfo.keypad.outputcodever)
                obdarex_y += step_y
                drawVersionData(g, obdarex_y, "Software Platform:", instrument.softwareinfo.platform.outputcodever, "Rev. " & instrument.softwareinfo.platform.outputrev)
                obdarex_y += step_y
                drawVersionData(g, obdarex_y, "Language:", lang.code & "-" & lang.version, "Rev. " & lang.revision)
                obdarex_y += step_y
            Else
                ' Page 1 holds only this row.
                drawVersionData(g, obdarex_y, "TEC Driver:", instrument.softwareinfo.tecboard.outputcodever, "Rev. " & instrument.softwareinfo.tecboard.outputrev)
                obdarex_y += step_y
            End If
        ElseIf datamode = DATAMODE_HARDWARE Then
            drawVersionData(g, obdarex_y, "Serial No:", instrument.serialno)
            obdarex_y += step_y
            drawVersionData(g, obdarex_y, "Model:", instrument.model)
            obdarex_y += step_y
            drawVersionData(g, obdarex_y, "Main:", "61-A42")
            obdarex_y += step_y
            ' Tab-separated entries each go on their own line, for example "A" tab "B" becomes
            ' "A," newline "B". This is the last row, so the extra lines cannot overlap another
            ' row.
            Dim modbstring As String = instrument.modlist.Replace(ControlChars.Tab, "," & ControlChars.NewLine)
            drawVersionData(g, obdarex_y, "Additional Notes:", modbstring)
            obdarex_y += step_y
        ElseIf datamode = DATAMODE_NETWORK Then
            Dim dhcpstate As String = "Enabled"
            Dim ipv4address As String = ""

            Dim softKey As Microsoft.Win32.RegistryKey
            ' The key is opened for writing, though the only access below is a single read.
            softKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\Tcpip", True)
            ' A missing EnableDHCP value counts as "1". The value is offset by 2, so "1" reads
            ' lang entry 3 and "0" reads entry 2.
            dhcpstate = globals.lang.values(2 + CInt(softKey.GetValue("EnableDHCP", "1")))
            softKey.Close()

            drawVersionData(g, obdarex_y, "DHCP:", dhcpstate)
            obdarex_y += step_y
            ' The address lookup runs only while Ethernet is connected; otherwise fixed text is
            ' shown.
            If globals.EthernetConnected Then
                ipv4address = globals.GetIPv4Address
            Else
                ipv4address = "Not connected"
            End If
            drawVersionData(g, obdarex_y, "IP Address:", ipv4address)

        End If
    End Sub

End Class
