''' <summary>
''' A settings form with three menu items: the USB serial link, network settings, and the record
''' output format with its destination. On load it copies the serial settings into a backup, fills
''' the format and destination caption arrays, builds the menu and starts the header timer. Keys and
''' the four soft-button picture boxes set menus.action and call menuactions, which handles the
''' selected item by its name. Afterwards menuactions either rebuilds and redraws the menu, or on
''' quit saves the serial settings if they differ from the backup and closes with Cancel.
''' </summary>
Public Class MenuSetupRecordingPorts

    ' Make the variables private to hide the underlying structure from other classes
    Private backupserial As New classconfig.classserial
    ''' <summary>
    ''' Redrawn on every timer tick and assigned again to the header picture box.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)

    Private stats As New PRILATEC.stats.classStatsForm(Me.ToString)

    ''' <summary>
    ''' Three captions (indices 0 to 2) that menuupdate indexes directly with
    ''' config.record.limsformat, and valuesLIMSDest with limsdest, so those settings must stay
    ''' within 0 to 2.
    ''' </summary>
    Private valuesLIMSFormat(2) As String
    Private valuesLIMSDest(2) As String

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim gfx As Graphics = Me.CreateGraphics

        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, gfx)
        gfx.Dispose()

        Me.BackColor = backgroundcolour

        ' Taken before anything can change the serial settings, so the quit check compares against
        ' the values the form opened with.
        config.serial.copycontents(backupserial)

        ' Runs before setuptext, so the first menuupdate reads ftdi_com_handle after this call.
        ftdi_reconnectdevices(False)

        ' The captions must be filled before setuptext, because its menuupdate call reads both
        ' arrays.
        valuesLIMSFormat(0) = lang.values(120)
        valuesLIMSFormat(1) = lang.values(173)
        valuesLIMSFormat(2) = lang.values(172)
        valuesLIMSDest(0) = lang.values(121)
        valuesLIMSDest(1) = lang.values(122)
        valuesLIMSDest(2) = lang.values(158)

        setuptext(True)

        ' Calling the tick handler directly paints the header at once instead of waiting for the
        ' first timer interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

    End Sub

    ''' <summary>
    ''' Handles the pending menus.action for the current item, then either redraws the menu or, on
    ''' quit, saves changed serial settings and closes the form.
    ''' </summary>
    Public Sub menuactions()
        Dim scratchmenu As New classmenu
        Dim goodlink As Boolean

        ' The header timer stays stopped while dialogs run; it is turned back on at the end only
        ' when the action is not quit.
        timerUpdateHeader.Enabled = False

        ' Snapshot of the shared menu state, restored before the redraw so changes made by the
        ' dialogs called below do not remain.
        menus.backupto(scratchmenu)

        ' Flag value 4 blocks actions on an item; menuupdate sets it on item 2 when record mode is
        ' 0 or 4.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) Then
                Select Case menus.item(menus.curpos).name
                    Case lang.names(40)
                        goodlink = False
                        ' A nonzero handle means the port is already open, so the link is used as
                        ' it is.
                        If ftdi_com_handle <> 0 Then
                            goodlink = True
                        Else
                            Dim repeatselect As Boolean = True
                            Dim reconnect As Boolean = False

                            ' All ports are closed and the serial number is set to "-", which
                            ' menuupdate shows as the unassigned caption.
                            ftdi_closeserialports(True, True, True)
                            instrument.ftdicomserialno = "-"

                            ' While any device is attached this prompt repeats; OK ends the loop,
                            ' sets reconnect and skips the search. Otherwise the loop ends once
                            ' the device count reaches zero.
                            While (ftdi.noofdevices("") > 0) And reconnect = False
                                If msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(586, 1), lang.keyrefsmuli(1, 0, 0, 0), 12, False, False, False, True, False) = Windows.Forms.DialogResult.OK Then
                                    reconnect = True
                                End If
                            End While

                            If reconnect = False Then
                                repeatselect = True
                                ' repeatselect forces at least one prompt; after that it repeats
                                ' until exactly one device is present or OK is pressed. With 0
                                ' devices, for example, it keeps prompting until one is plugged
                                ' in.
                                While ((ftdi.noofdevices("") <> 1) And (reconnect = False)) Or repeatselect
                                    If msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(588, 1), lang.keyrefsmuli(1, 0, 0, 0), 13, False, False, False, False, True) = Windows.Forms.DialogResult.OK Then
                                        reconnect = True
                                    End If
                                    repeatselect = False
                                End While
                            End If

                            If reconnect = False Then
                                Dim result As Integer()
                                ' Only the number of matches is used: a serial number is read only
                                ' when exactly one match is found.
                                result = ftdi.finddevices(New String() {"US232R", "FT232R", "USB-RS232 Cable", "Chipi-X"})

                                ' New Byte(64) gives 65 bytes, indices 0 to 64.
                                Dim scratch_serno As Byte() = New Byte(64) {}
                                Dim index As Integer = 0

                                ' Only set the serial number if a single device is present of serveral of the same type have been connected.
                                ' If the user has more than one device set, they'll need to select from the last menu.
                                If result.Length = 1 Then
                                    Dim newserial As String 
                                    Dim ftstatus As FT_STATUS

                                    ' Reads device index 0 into scratch_serno; on success, the
                                    ' text up to the first zero byte is taken as the serial
                                    ' number.
                                    ftstatus = FT_ListDevices(0, scratch_serno, &H40000001)

                                    If ftstatus = FT_STATUS.FT_OK Then
                                        newserial = System.Text.Encoding.ASCII.GetString(scratch_serno, 0, Array.IndexOf(Of Byte)(scratch_serno, 0))

                                        Dim foundmatch As Boolean = False

                                        ' If the serial number is free, it is stored, saved and
                                        ' the ports are opened. Otherwise a prompt shows the
                                        ' current owner: result 8 clears that assignment and the
                                        ' loop tries again, and any other result ends the loop
                                        ' without assigning it.
                                        Do 
                                            If ftdi.alreadyassigned(newserial) = False Then
                                                instrument.ftdicomserialno = newserial
                                                instrument.save()
                                                ftdi_openserialports()
                                                foundmatch = True

                                            Else
                                                Select Case msgpopup.showdialog(menus.title, lang.dialogsnext(590, 1) & vbNewLine & vbNewLine & "   • " & ftdi.alreadyassignedto(newserial), lang.keyrefsmuli(1, 0, 0, 9), 2, False, False, False, False, False)
                                                    Case 8
                                                        ftdi.clearassignment(newserial)
                                                    Case Else ' Change the device
                                                        foundmatch = True
                                                End Select
                                            End If
                                        Loop While foundmatch = False
                                    End If

                                End If

                                ' Success is judged only by the handle. With a port open, only a
                                ' dialog result of 8 accepts the link; otherwise a failure message
                                ' is shown and goodlink stays False.
                                If ftdi_com_handle <> 0 Then
                                    Select Case msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(556, 1), lang.keyrefsmuli(1, 0, 0, 16), 5, False, False, False, False, False)
                                        Case 8
                                            goodlink = True
                                    End Select
                                Else
                                    msgpopup.showdialog(menus.item(menus.curpos).name, lang.dialogsnext(558, 1), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)
                                End If


                            End If
                        End If
                        ' An accepted link is set up from the stored baud and word length before
                        ' the ports are applied.
                        If goodlink Then
                            configureserial(config.serial.baud, config.serial.wordlen)
                            setSerialPorts()
                        End If

                    Case lang.names(223)
                        MenuSetupRecordingPortsNetwork.ShowDialog()

                    Case lang.names(350)
                        ' The format is chosen from the three captions; a destination is asked for
                        ' only when the format is nonzero, matching how menuupdate shows "format
                        ' -> destination".
                        alist.autolistfromarray(config.record.limsformat, menus.item(menus.curpos).name, valuesLIMSFormat, False)
                        If config.record.limsformat Then
                            alist.autolistfromarray(config.record.limsdest, lang.names(351), valuesLIMSDest, False)
                            If alist.action = classalist.actionresult.selected Then
                                menus.action = classmenu.menuaction.quit
                            End If
                        End If
                End Select
                ' Clearing the action here means the quit check below is skipped and the menu is
                ' redrawn.
                menus.action = classmenu.menuaction.none

            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) Then
                Select Case menus.item(menus.curpos).name
                End Select
                ' Left and right come from menu_KeyUp only for items whose flags include 2; the
                ' action is cleared here.
                menus.action = classmenu.menuaction.none
            End If

        End If

        If menus.action And classmenu.menuaction.dma Then

        ElseIf menus.action And classmenu.menuaction.quit Then
            ' Settings are written and logged only when they differ from the snapshot taken at
            ' load.
            If (backupserial.different(config.serial)) Then
                config.serial.save()
                syslog.add(classsyslog.types.CONFIG_CHANGE, "USB Serial port settings changed.")
            End If

            ' Setting DialogResult closes a form shown modally.
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        End If

        ' Refresh path: undo dialog changes to the menu, recompute item values, redraw and resume
        ' the header timer.
        If menus.action <> classmenu.menuaction.quit Then
            ' Refresh the screen
            menus.restorefrom(scratchmenu)
            menuupdate()
            Dim gfx As Graphics = Me.CreateGraphics()
            menus.drawmenu(gfx)
            gfx.Dispose()
            timerUpdateHeader.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Builds the three menu items; with init the menu is cleared first. count must stay 3, because
    ''' menuupdate writes items 0 and 2 by index.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)

        If init Then
            menus.clear(True)
        End If

        menus.title = lang.names(302)

        menus.item(0).setup(lang.names(40), 1, "")
        menus.item(1).setup(lang.names(223), 0, "")
        menus.item(2).setup(lang.names(350), 1, "")
        menus.count = 3

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()
    End Sub


    Public Sub menuupdate()


        ' Item 0 shows one of three states: "-" gives the unassigned caption, an open handle gives
        ' "baud, word-length caption" (wordlen 1 picks lang.values(34)), otherwise the closed
        ' caption.
        If instrument.ftdicomserialno = "-" Then
            menus.item(0).value = lang.values(171)
        Else
            If ftdi_com_handle <> 0 Then
                menus.item(0).value = config.serial.baud.ToString() & ", " & lang.values(33 + config.serial.wordlen)
            Else
                menus.item(0).value = lang.values(152)
            End If
        End If

        ' Example: limsformat 2 and limsdest 1 give valuesLIMSFormat(2) & " -> " &
        ' valuesLIMSDest(1); format 0 shows its caption alone.
        If config.record.limsformat > 0 Then
            menus.item(2).value = valuesLIMSFormat(config.record.limsformat) & " -> " & valuesLIMSDest(config.record.limsdest)
        Else
            menus.item(2).value = valuesLIMSFormat(config.record.limsformat)
        End If

        If (config.record.mode = 0) Or (config.record.mode = 4) Then
            ' Record modes 0 and 4 block the format item; AND with &H7FFFFFFB clears the 4 bit
            ' (and the top bit) to allow it again.
            menus.item(2).flags = menus.item(2).flags Or 4
        Else
            menus.item(2).flags = menus.item(2).flags And &H7FFFFFFB
        End If

    End Sub

#Region " Menu navigation "

    ''' <summary>
    ''' Each key press is logged to stats and passed to the menu; any nonzero action it sets is then
    ''' handled.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender as Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender,e)
        If menus.action Then
            menuactions()
        End If
    End Sub

    Public buttonheld As Boolean
    ''' <summary>
    ''' Function keys and their navigation equivalents only show the matching button as pressed; the
    ''' action runs on key-up.
    ''' </summary>
    Private Sub menu_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Placeholder arguments; the handlers called here do not read them.
        Dim blank As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)


        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, blank)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, blank)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, blank)
            Case Keys.F4, Keys.Return
                picboxSoftD_MouseDown(sender, blank)
        End Select

    End Sub
    Private Sub menu_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp

        Dim blank As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' If buttonheld is set, this key-up is ignored and the flag cleared, so the next release
        ' acts normally.
        If buttonheld = False Then
            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, blank)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, blank)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, blank)
                Case Keys.F4, Keys.Return
                    picboxSoftD_MouseUp(sender, blank)
                Case Keys.Left
                    ' Left and right act only on items whose flags include 2.
                    If menus.item(menus.curpos).flags And 2 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If menus.item(menus.curpos).flags And 2 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If

    End Sub

    'PICBOXES ON MAIN PAGE
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Soft key A quits: menuactions then saves changed serial settings and closes the form.
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim gfx As Graphics

        ' Moves the cursor up and redraws at once without going through menuactions.
        menus.Menu_Up()
        gfx = Me.CreateGraphics()
        menus.drawmenu(gfx)
        gfx.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim gfx As Graphics

        ' Moves the cursor down and redraws at once.
        menus.Menu_Down()
        gfx = Me.CreateGraphics()
        menus.drawmenu(gfx)
        gfx.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Soft key D selects the current item.
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    'Fix for button-eating in compact framework
    'PicBoxSoftA
    Friend Sub picboxSoftA_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        ' Mouse-down only changes the colour; the action runs from MouseUp, which calls the Click
        ' routine, since the Click subs handle no events themselves.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        'now do the actions for the mouse up!
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(sender As Object, e As PaintEventArgs) Handles picboxSoftA.Paint
        ' Each button is painted with its own key caption from lang.keyrefs.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    'PicBoxSoftB
    Private Sub picboxSoftB_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        'now do the actions for the mouse up!
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(sender As Object, e As PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    'PicBoxSoftC
    Private Sub picboxSoftC_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        'now do the actions for the mouse up!
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(sender As Object, e As PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    'PicBoxSoftD
    Private Sub picboxSoftD_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        'now do the actions for the mouse up!
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(sender As Object, e As PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    'TIMER
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The same bitmap is redrawn and reassigned each tick so the header picture box shows the
        ' new content.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap

    End Sub



#End Region


    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' A full repaint clears to the background, draws the frame, then the menu.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub MenuSetupSystemCommsSerial_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key-press statistics collected by this form are saved when it closes.
        stats.save()
    End Sub

End Class
