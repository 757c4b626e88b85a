' Shows the recording settings menu, where the user picks a recording mode and an output channel
' and can open two sub-dialogs. On load the current record settings are copied into a backup, the
' four menu items are built and the header timer starts. Keys and soft buttons set menus.action;
' menuactions then carries out that action and redraws the menu. For the output channel it can run
' an unplug/plug-in sequence to bind one FTDI USB serial device. On quit some mode/output
' combinations are refused, and otherwise the record is saved and logged only if it differs from
' the backup.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data.SqlServerCe
Imports PRILATEC.globals
Imports PRILATEC.colourandconnect
Imports PRILATEC.stats

Public Class MenuSetupRecording
    ''' <summary>
    ''' The header image buffer is 480 pixels wide and headerheight tall; each timer tick redraws it
    ''' and hands it to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Dim stats As New classStatsForm(Me.ToString)
    ''' <summary>
    ''' Holds a copy of config.record taken at load; on quit it is compared with the live record to
    ''' decide whether to save and log.
    ''' </summary>
    Dim backuprecord As New classconfig.classrecord
    ''' <summary>
    ''' When True, the next KeyUp does nothing except reset the flag to False; being Public, it can
    ''' be set from outside this form.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim g As Graphics

        g = CreateGraphics()

        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)

        g.Dispose()


        Me.BackColor = backgroundcolour

        ' The copy must be taken before any menu action edits config.record, or the quit
        ' comparison would see edited values as the originals.
        config.record.copycontents(backuprecord)

        ' A printer setting of 1 uses an FTDI serial device, so that device is reconnected before
        ' the menu shows its status.
        If config.record.printer = 1 Then ftdi_reconnectdevices(False)

        setuptext(True)

        ' Calling the tick handler directly draws the header at once instead of leaving it blank
        ' until the first timer interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled() = True


    End Sub


    ''' <summary>
    ''' Recomputes the displayed values and the disabled bit of item 1 from config.record; it is
    ''' called after every action and from setuptext.
    ''' </summary>
    Public Sub menuupdate()

        ' Mode text is lang.values at offset 58, e.g. mode 2 shows lang.values(60); the output
        ' text below uses offset 115 the same way.
        menus.item(0).value = lang.values(58 + config.record.mode)

        menus.item(1).value = lang.values(115 + config.record.printer)
        ' For output 1 a status is appended: value 171 when no serial number is stored ("-"), or
        ' value 152 when one is stored but ftdi_print_handle is 0 (not open).
        If config.record.printer = 1 Then
            If instrument.ftdiprintserialno = "-" Then
                menus.item(1).value &= ", " & lang.values(171)
            Else
                If (ftdi_print_handle = 0) Then menus.item(1).value &= ", " & lang.values(152)
            End If
        End If

        ' Bit 4 disables item 1 when mode is 0 or 2; the mask 2147483643 clears only bit 4, e.g.
        ' flags 5 And 2147483643 gives 1.
        If config.record.mode = 0 Then
            menus.item(1).flags = menus.item(1).flags Or 4
        Else
            If config.record.mode = 2 Then
                menus.item(1).flags = menus.item(1).flags Or 4
            Else
                menus.item(1).flags = menus.item(1).flags And 2147483643
            End If
        End If


    End Sub

    ''' <summary>
    ''' Handles the current menus.action: selection or left/right on an enabled item, then quit
    ''' validation, then a redraw unless the form is quitting.
    ''' </summary>
    Public Sub menuactions()

        Dim backupmenu As New classmenu

        Dim serialarray As Byte() = {}

        ' The header timer is stopped while dialogs may be shown and is only turned back on in the
        ' redraw step at the end.
        timerUpdateHeader.Enabled = False


        ' The menu state is snapshotted here and restored before redrawing, so changes made to
        ' menus while the action runs are undone, apart from what menuupdate then recomputes.
        menus.backupto(backupmenu)

        ' Items with bit 4 set ignore select and left/right, but a quit is still handled further
        ' down.
        If (menus.item(menus.curpos).flags And 4) = 0 Then

            If (menus.action And classmenu.menuaction.selected) <> 0 Then

                Select Case menus.item(menus.curpos).name

                    Case lang.names(46) ' recording

                        ' autolist edits the mode over 6 choices labelled from lang.values(58);
                        ' the output list below has 5 choices from lang.values(115).
                        alist.autolist(config.record.mode, menus.item(menus.curpos).name, 58, 6)

                    Case lang.names(39) ' Comms

                        alist.autolist(config.record.printer, menus.item(menus.curpos).name, 115, 5)

                        If alist.action = classalist.actionresult.selected Then

                            ' For output 1 with a device already open, only the serial settings
                            ' are refreshed; otherwise the user is guided to bind exactly one
                            ' device.
                            If config.record.printer = 1 Then

                                Dim updateprintserials As Boolean = False

                                If ftdi_print_handle <> 0 Then
                                    updateprintserials = True
                                Else

                                    Dim updateduplicates As Boolean = True
                                    Dim devicecancel As Boolean = False
                                    Dim updatesuccess As Boolean = False


                                    ' Close port to ensure not holding handle open

                                    ftdi_closeserialports(True, True, True)

                                    ' Clear serial no in instrument
                                    instrument.ftdiprintserialno = "-"

                                    ' Repeats the unplug prompt while any FTDI device is present;
                                    ' a dialog result of 1 cancels the whole sequence.
                                    Do While (ftdi.noofdevices("") > 0) And Not devicecancel

                                        If msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(60 * 9 + 46, 1), lang.keyrefsmuli(1, 0, 0, 0), 12, False, False, False, True, False) = 1 Then devicecancel = True


                                    Loop

                                    If Not devicecancel Then

                                        updateduplicates = True


                                        ' And binds tighter than Or, so this reads (count <> 1 And
                                        ' Not cancelled) Or updateduplicates; since
                                        ' updateduplicates starts True, the plug-in prompt is
                                        ' always shown at least once, then repeats until exactly
                                        ' one device is present or the user cancels.
                                        Do While Not (ftdi.noofdevices("") = 1) And Not devicecancel Or updateduplicates

                                            ' Ask the user to plug something in!
                                            If msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(60 * 9 + 48, 1), lang.keyrefsmuli(1, 0, 0, 0), 13, False, False, False, False, True) = 1 Then devicecancel = True
                                            updateduplicates = False

                                        Loop

                                    End If

                                    If Not devicecancel Then

                                        ' Connect to device
                                        Dim loc As Integer() = ftdi.finddevices("US232R", "FT232R", "USB-RS232 Cable", "Chipi-X")
                                        Dim serialbytes As Byte() = New Byte(64) {}
                                        Dim tmpi As Integer = 0

                                        ' Only one or two matching devices are accepted; the
                                        ' serial number read is always that of device index 0.
                                        If loc.Length = 1 Or loc.Length = 2 Then

                                            Dim st As D2XX_mod.FT_STATUS = D2XX_mod.FT_ListDevices(0, serialbytes, &H40000001)
                                            If st = D2XX_mod.FT_STATUS.FT_OK Then
                                                ' The serial number is the ASCII text in serialbytes
                                                ' before the first zero byte; New Byte(64) gives a
                                                ' 65-byte buffer.
                                                Dim serialnon20 As String = System.Text.Encoding.ASCII.GetString(serialbytes, 0, System.Array.IndexOf(serialbytes, CType(0, Byte)))


                                                ' Set serial No
                                                Dim done As Boolean = False
                                                ' If the serial number is not bound elsewhere it is
                                                ' stored, saved and opened; if it is, a dialog
                                                ' result of 8 clears the other binding and the loop
                                                ' retries, and any other result ends it.
                                                Do
                                                    ' update serial no and open
                                                    If Not ftdi.alreadyassigned(serialnon20) Then
                                                        instrument.ftdiprintserialno = serialnon20
                                                        instrument.save()
                                                        ftdi_openserialports()
                                                        updatesuccess = True
                                                        done = True ' exit now
                                                    Else

                                                        If msgpopup.showdialog(menus.title, lang.dialogsnext(60 * 9 + 50, 1) & vbNewLine & vbNewLine & "   • " & ftdi.alreadyassignedto(serialnon20), lang.keyrefsmuli(1, 0, 0, 9), 2, False, False, False, False, False) = 8 Then
                                                            ' clear queue and try again
                                                            ftdi.clearassignment(serialnon20)

                                                        Else
                                                            done = True
                                                        End If
                                                    End If

                                                Loop Until done

                                            End If

                                        End If

                                        ' A non-zero handle means the open worked; the user then
                                        ' confirms, with result 8, whether to apply the serial
                                        ' settings; otherwise only a message is shown.
                                        If ftdi_print_handle <> 0 Then
                                            If msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(60 * 9 + 16, 1), lang.keyrefsmuli(1, 0, 0, 16), 5, False, False, False, False, False) = 8 Then
                                                updateprintserials = True
                                            End If

                                        Else
                                            msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(60 * 9 + 18, 1), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)

                                        End If


                                    End If

                                    ' Any cancel or failed bind resets the output to 0, so output
                                    ' 1 is never left set without a bound device.
                                    If Not updatesuccess Then config.record.printer = 0

                                End If

                                ' Applies the stored baud rate and word length to the serial port
                                ' and then refreshes the port setup.
                                If updateprintserials Then

                                    configureserial(config.record.printerbaud, config.record.printerwordlen)
                                    setSerialPorts()

                                End If

                            Else
                                ' Output 4 asks for an IP address; the stored address changes only
                                ' if the dialog ends with the enter action.
                                If config.record.printer = 4 Then
                                    ipaddressin.address = config.record.printeripaddress
                                    ipaddressin.title = lang.names(229)
                                    ipaddressin.caption = lang.names(226) & ":"
                                    ipaddressin.showdialog()
                                    If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then config.record.printeripaddress = ipaddressin.address
                                End If

                                ' Every output other than 1 releases the print port and clears and
                                ' saves the stored serial number, so a later choice of 1 starts
                                ' the binding sequence from scratch.
                                ftdi_closeserialports(False, True, False)

                                ' Clear serial no in instrument
                                instrument.ftdiprintserialno = "-"
                                instrument.save()
                            End If

                        End If

                    Case lang.names(34) ' Remote
                        MenuSetupRecordingTrace.ShowDialog()

                    Case lang.names(302) ' Ports
                        MenuSetupRecordingPorts.ShowDialog()

                End Select

                ' The action is cleared so the checks below and the redraw do not treat this as a
                ' quit.
                menus.action = classmenu.menuaction.none

            ElseIf (menus.action And 12) <> 0 Then


                Select Case menus.item(menus.curpos).name

                    Case lang.names(46) ' recording

                        togglesetting(config.record.mode, 0, 5, menus.action)

                End Select

                menus.action = classmenu.menuaction.none

            End If

        End If

        ' A dma action is checked first, so when that bit is set the quit branch below is skipped.
        If (menus.action And classmenu.menuaction.dma) <> 0 Then

        ElseIf (menus.action And classmenu.menuaction.quit) <> 0 Then

            ' Quitting is refused when the mode is neither 0 nor 2 while output and limsformat are
            ' both 0, e.g. mode 1 with no output; clearing the action keeps the form open and
            ' redrawn.
            If Not (config.record.mode = 0) And Not (config.record.mode = 2) And (config.record.printer = 0) And (config.record.limsformat = 0) Then

                msgpopup.showdialog(lang.titles(57), lang.dialogs(171 + 210), lang.keyrefsmuli(0, 0, 0, 16), 2, False, False, False, False, False)
                menus.action = classmenu.menuaction.none

            ElseIf (config.record.mode = 4) And (config.record.printer = 0) Then

                msgpopup.showdialog(lang.titles(57), lang.dialogs(171 + 210), lang.keyrefsmuli(0, 0, 0, 16), 2, False, False, False, False, False)
                menus.action = classmenu.menuaction.none

            Else

                ' Saving and logging happen only when the record differs from the copy taken at
                ' load.
                If Not config.record.different(backuprecord) Then
                Else
                    config.record.save()
                    syslog.add(2, "Record settings changed.")
                End If

                ' And then return
                DialogResult = Windows.Forms.DialogResult.Cancel

            End If
        End If


        ' After a refused quit the action is none, so this redraw runs and the header timer
        ' restarts.
        If menus.action <> classmenu.menuaction.quit Then

            menus.restorefrom(backupmenu)
            menuupdate()

            Dim g As Graphics

            g = CreateGraphics()

            menus.drawmenu(g)

            g.Dispose()

            timerUpdateHeader.Enabled() = True

        End If


    End Sub

    ''' <summary>
    ''' Builds the four menu items; init clears the menu first, and the flags set here are the
    ''' starting bits that menuupdate later adds to.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)

        Dim flags As Integer

        If init Then menus.clear(True)

        menus.title = lang.titles(57)

        ' Item 0 gets bit 2, which lets the left and right keys step its value; items 2 and 3 open
        ' sub-dialogs.
        flags = 3
        menus.item(0).setup(lang.names(46), flags, "")
        flags = 1
        menus.item(1).setup(lang.names(39), flags, "")
        flags = 0
        menus.item(2).setup(lang.names(34), flags, "")
        flags = 0
        menus.item(3).setup(lang.names(302), flags, "")

        menus.count = 4

        ' The title label shows the same text as menus.title, and the header timer redraws that
        ' label text.
        labTitle.Font() = stdfont

        labTitle.Text = menus.title

        menuupdate()


    End Sub

    ''' <summary>
    ''' Key presses go to the menu first; menuactions runs only if that sets an action.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        stats.recordkeypress(e, statskeyheld.notheld)

        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Key down only shows the pressed colour on the matching soft button; the action itself
    ''' happens on key up through the MouseUp handlers.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        ' An empty left-button mouse event so key handling can reuse the mouse handlers.
        Dim mouseevent As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        Select Case (e.KeyCode)
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, mouseevent)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, mouseevent)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, mouseevent)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, mouseevent)
        End Select


    End Sub


    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        Dim mouseevent As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        ' A held-button release is swallowed once, so the key up that follows a held press
        ' triggers nothing.
        If Not buttonheld Then
            stats.recordkey(e.KeyCode, statskeyheld.notheld)
            Select Case (e.KeyCode)
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, mouseevent)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, mouseevent)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, mouseevent)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, mouseevent)

                ' Left and right work only on items with bit 2; after setuptext that is item 0.
                Case Keys.Left ' decrement option etc.
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If

                Case Keys.Right
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If

    End Sub

#Region "SoftKeys"


    ''' <summary>
    ''' Soft key A requests a quit, which menuactions may refuse as shown there.
    ''' </summary>
    Private Sub picboxSoftA_Click( _
    ByVal sender As System.Object, _
    ByVal e As System.EventArgs)


        menus.action = classmenu.menuaction.quit
        menuactions()

    End Sub

    ''' <summary>
    ''' Moves the selection up and redraws at once, without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click( _
     ByVal sender As System.Object, _
     ByVal e As System.EventArgs)

        menus.Menu_Up()

        Dim g As Graphics

        g = Me.CreateGraphics()

        menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftC_Click( _
     ByVal sender As System.Object, _
     ByVal e As System.EventArgs)

        menus.Menu_Down()

        Dim g As Graphics

        g = Me.CreateGraphics()

        menus.drawmenu(g)
        g.Dispose()

    End Sub

    Private Sub picboxSoftD_Click( _
     ByVal sender As System.Object, _
     ByVal e As System.EventArgs)

        menus.action = classmenu.menuaction.selected

        menuactions()
    End Sub

    ''' <summary>
    ''' Press only changes the colour; the release restores it and runs the click, so actions fire
    ''' on release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Each soft button draws its label from lang.keyrefs: 1 for A, then 6, 7 and 8 for B, C and D.
    ''' </summary>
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
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

#End Region

    ''' <summary>
    ''' Redraws the same header bitmap with the title text and reassigns it to the picture box so
    ''' the new content is shown.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Full repaint: clears to the background colour, draws the frame and then the menu over it.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        e.Graphics.Clear(Me.BackColor)

        drawmenuframe(e.Graphics, True)


        menus.drawmenu(e.Graphics)


    End Sub

    ''' <summary>
    ''' Key statistics recorded during this form are saved when it closes.
    ''' </summary>
    Private Sub MenuSetupSystemComms_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
    End Sub
End Class
