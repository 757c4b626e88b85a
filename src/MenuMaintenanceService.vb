''' <summary>
''' The service level (Maintenance - Service): the service inspection (when next due, the last
''' service, the maintenance report as a PDF, recording a service) and the service screens. In
''' standbymode the sensor is off, so the screens that need it are greyed.
''' </summary>
Public Class MenuMaintenanceService
    ''' <summary>
    ''' Off-screen image the header is drawn into on each timer tick and then handed to
    ''' picboxHeaderInfo. It is 480 pixels wide and headerheight tall, and the one bitmap is reused
    ''' for the life of the form.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Collects key statistics under this form's ToString name; they are written out only by
    ''' stats.save when the form closes.
    ''' </summary>
    Private stats As New PRILATEC.stats.classStatsForm(Me.ToString)
    Public buttonheld As Boolean
    ''' <summary>
    ''' Set by the caller before ShowDialog. It is read in menuupdate to grey the sensor tools, and
    ''' in menuactions to cap the restore level at 3.
    ''' </summary>
    Public standbymode As Boolean

    ''' <summary>
    ''' Layout runs before setuptext so the title label and soft buttons already have their places.
    ''' The header is then drawn once through the tick handler, so it shows before the first timer
    ''' interval has passed.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = CreateGraphics()
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        BackColor = backgroundcolour
        setuptext(True)
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    Sub setuptext(Optional ByVal init As Boolean = False)
        ' Only the call from Load clears the shared menus. Later calls from menuactions rewrite
        ' names over the items restored from the backup, so the cursor position survives a child
        ' screen.
        If init Then menus.clear(True)
        menus.title = lang.names(289)
        ' menuactions dispatches on the position, so the order here is the order there.
        menus.item(0).setup(lang.names(372), 1, "") ' NEXT SERVICE
        menus.item(1).setup(lang.names(373), 0, "") ' SERVICE REPORT
        menus.item(2).setup(lang.names(374), 0, "") ' RECORD SERVICE
        menus.item(3).setup(lang.names(375), 0, "") ' SERVICE SETTINGS
        menus.item(4).setup(lang.names(376), 0, "") ' PROBE CALIBRATION
        menus.item(5).setup(lang.names(377), 0, "") ' PELTIER CHECK
        menus.item(6).setup(lang.names(378), 0, "") ' PELTIER PERFORMANCE
        menus.item(7).setup(lang.names(379), 0, "") ' RAW DATA
        menus.item(8).setup(lang.names(380), 0, "") ' RESTORE DEFAULTS
        ' count must match the nine items set up above; positions 0 to 8 are exactly the cases of
        ' menuactions.
        menus.count = 9
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    Sub menuupdate()
        Dim i As Integer
        ' Only item 0 carries a value, and it is refreshed on every setuptext, so the figure is
        ' current again after Record Service returns.
        menus.item(0).value = maintenance.serviceinspection.daysuntilnextdue(True)
        ' The sensor tools need the sensor on; the Peltier tools need a Peltier.
        For i = 4 To 7
            ' And binds tighter than Or, so this reads standbymode Or ((i = 5 Or i = 6) And
            ' usepeltier = 0). In standby items 4 to 7 are all greyed; otherwise only 5 and 6 are,
            ' and only when there is no Peltier. Flag 4 is only ever added here, never cleared.
            If standbymode Or (i = 5 Or i = 6) And instrument.usepeltier = 0 Then menus.item(i).flags = menus.item(i).flags Or 4
        Next
    End Sub

    Sub menuactions()
        ' The child screens opened below reuse the same global menus object
        ' (MenuServiceToolsDefault clears it in its Load). Its state is copied out here and
        ' restored at the end; without that, this list would come back showing the child's items.
        Dim backupmenus As New classmenu
        Dim g As Graphics = CreateGraphics()
        Dim text As String

        ' The header timer stops while a child dialog runs and is restarted only on the path that
        ' keeps this form open.
        timerUpdateHeader.Enabled = False
        menus.backupto(backupmenus)

        ' A greyed item (flag 4) does nothing: the action is left as it was, nothing opens, and
        ' the list is simply rebuilt and redrawn below.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                ' The service screens show menus.title as their title.
                menus.title = menus.item(menus.curpos).name
                With maintenance.serviceinspection
                    Select Case menus.curpos
                        Case 0
                            ' The text is built from the last recorded service, one line each with
                            ' a line break. The closing line comes from daysuntilnextdue(False),
                            ' whereas the menu item shows daysuntilnextdue(True).
                            text = lang.names(136) & " " & .lastservice.timedate.ToString(config.datetime.currentdateformat) & vbCrLf
                            text &= lang.names(293) & ": " & .lastservice.engineer & vbCrLf
                            text &= lang.names(294) & ": " & .lastservice.engineercompany & vbCrLf
                            text &= lang.names(295) & ": " & .recommendedfrequencystring(99, False) & vbCrLf
                            text &= .daysuntilnextdue(False)
                            msgpopup.showdialog(lang.names(289), text, lang.keyrefs(1) & ",,,", 2, False, False, False, False, False)
                        Case 1
                            ' The popup is drawn straight onto the form before the report is
                            ' written, because the output runs on this thread and the form is not
                            ' repainted until it finishes.
                            DrawPopupMessage(g, lang.dialogs(584), stdfont, "")
                            ' The file name joins the serial number, the current time as
                            ' yyMMdd_HHmmss and a fixed suffix, so each second gives a different
                            ' name. When the call returns False, no message is shown.
                            If pdfoutput.outputinstrumentmaintenancereport("\SDMemory\PRILATEC\User\", instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_ServiceReport.pdf") Then
                                msgpopup.showdialog(menus.title, lang.dialogs(583), lang.keyrefsmuli(1, 0, 0, 16), 2, False, False, False, False, False)
                            End If
                        Case 2
                            MenuServiceToolsRecordservice.ShowDialog()
                        Case 3
                            MenuServiceSettings.ShowDialog()
                        Case 4
                            ' Set before each opening because the field belongs to the form's
                            ' default instance and would otherwise keep whatever value it last
                            ' held.
                            MenuServiceCalibrationProbes.disablesettings = False
                            MenuServiceCalibrationProbes.ShowDialog()
                        Case 5
                            ' Peltier Check switches the one-second timer back on when it quits.
                            frmMeasurementDisplay.timerBackgroundTasksOneSecond.Enabled = False
                            MenuServiceToolsPeltiercheck.ShowDialog()
                        Case 6
                            MenuServiceToolsPeltierPerformance.ShowDialog()
                        Case 7
                            MenuServiceToolsRawdata.ShowDialog()
                        Case 8
                            ' Restoring the calibration sends it to the sensor, so not in standby.
                            MenuServiceToolsDefault.deflevel = 4
                            ' Standby caps the offered groups at 3, which greys the calibration
                            ' item on the restore screen. The level is assigned on every opening,
                            ' so a 4 from an earlier visit never carries over.
                            If standbymode Then MenuServiceToolsDefault.deflevel = 3
                            MenuServiceToolsDefault.ShowDialog()
                    End Select
                End With
                ' Clearing the action makes the quit test below fail, so this form stays open and
                ' is rebuilt once the child closes.
                menus.action = classmenu.menuaction.none
            End If
        End If

        ' Only the A soft key sets quit. Setting DialogResult ends this modal form and returns
        ' control to the caller of ShowDialog.
        If (menus.action And classmenu.menuaction.quit) <> 0 Then
            DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            ' restorefrom must come before setuptext, which then rewrites the names and greyed
            ' flags over the restored cursor.
            menus.restorefrom(backupmenus)
            setuptext()
            ' The tick handler is called directly so the header is redrawn at once instead of on
            ' the next timer tick.
            timerUpdateHeader_Tick(New Object, New System.EventArgs)
            Refresh()
            timerUpdateHeader.Enabled = True
        End If
        g.Dispose()
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Each character is logged before the menu decides on an action; any action Menu_KeyPress
        ' sets is carried out straight away.
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then menuactions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' The key handlers reuse the mouse handlers with a dummy left-button event. F1 to F4,
        ' Escape, Up, Down and Enter therefore behave like touching the four soft buttons.
        Dim ev As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                ' Key down only shows the pressed colour; the action fires on key up.
                picboxSoftA_MouseDown(sender, ev)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, ev)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, ev)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, ev)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim ev As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' While buttonheld is set, the next key release is swallowed once and the flag cleared.
        If Not buttonheld Then
            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, ev)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, ev)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, ev)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, ev)
                Case Keys.Left
                    ' Left and Right act only on items carrying flag 2. menuactions here handles
                    ' selection only, so such an action just rebuilds and redraws the list.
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

    ''' <summary>
    ''' Not wired by a Handles clause: it is reached only through the MouseUp handler, so a touch or
    ''' key acts on release.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Moving the cursor redraws only the menu items; the header and frame are left as they
        ' are.
        menus.Menu_Up()
        Dim g As Graphics = CreateGraphics()
        menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Down()
        Dim g As Graphics = CreateGraphics()
        menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseDown
        ' Shows the pressed colour only; the release handler restores the up colour and runs the
        ' action.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft button paints its own label from lang.keyrefs, using entries 1, 6, 7 and 8 for
        ' A, B, C and D.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Draws into the same bitmap every tick and reassigns it so the picture box shows the new
        ' header.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As PaintEventArgs) Handles Me.Paint
        ' A full repaint clears to the background, draws the frame, then the current items; the
        ' Refresh in menuactions comes through here.
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics collected on this form are written when it closes.
        stats.save()
    End Sub
End Class
