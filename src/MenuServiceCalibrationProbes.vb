''' <summary>
''' Shows live readings for one temperature probe at a time and lets the user edit or calibrate its
''' scale constant, edit the Peltier control constants, or open a graph. The field selected chooses
''' the probe, and the SELECTED_ constants also index probenames. Load and the Switch key set
''' selected, displaypanel shows the matching panel, and timerTempData_Tick reads that probe and
''' fills the panel's labels. The four soft keys (A to D) act on mouse release or on the matching
''' key release, and what B and C do depends on selected. A closes the form, and the form's timers
''' are paused around modal dialogs.
''' </summary>
Public Class MenuServiceCalibrationProbes
    ''' <summary>
    ''' When True, the Const and Calib keys do nothing for the probes, PID editing is blocked, and
    ''' their button labels are not drawn; the Peltier Graph action still works.
    ''' </summary>
    Public disablesettings As Boolean =False
    Private Const SELECTED_SAMPLE As Byte = 0
    Private Const SELECTED_PRISM As Byte = 1
    Private Const SELECTED_EXTAMB As Byte = 2
    Private Const SELECTED_SPARE1 As Byte = 3
    Private Const SELECTED_SPARE2 As Byte = 4
    Private Const SELECTED_COMBIN As Byte = 5
    Private Const SELECTED_PELTIER As Byte = 6
    ''' <summary>
    ''' Index into probenames and the value that every key handler and the timer branch on. Slots 1
    ''' to 4 map to teccontrol and tempconsts index selected - 1, so slot 1 uses index 0.
    ''' </summary>
    Private selected As Byte =SELECTED_SAMPLE
    Private probenames() As String = {"Pol Sample", "TEC Sample", "Ext Amb", "Spare1", "Spare2", "Combination", "Peltier System"}
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Rolling window of recent readings for the selected probe, used for the min, max, mean and
    ''' spread labels. It is cleared on load, on a probe switch and when the 0 key is pressed.
    ''' </summary>
    Dim lastTemps As New List (Of Single)
    ''' <summary>
    ''' Window size: once the list holds 50 readings, each new reading first drops the oldest.
    ''' </summary>
    Dim MAXNOOFTEMPS As Integer = 50

     ''' <summary>
     ''' Constant of the Pol Sample probe, read once at load and shown in labStdConst; editing and
     ''' calibration overwrite it before it is written back.
     ''' </summary>
     Private tempconstant As Integer = 0
    ''' <summary>
    ''' When set, the next key release only clears this flag and fires no soft-key action.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuServiceCalibrationProbes_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Timers are turned off when the form closes and around dialogs, so each activation turns
        ' them back on.
        timerTempData.Enabled = True
        timerUpdateHeader.Enabled = True
    End Sub
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics

        g = Me.CreateGraphics

        ' The graphics object is used only for layout and is disposed straight after.
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        Me.BackColor = backgroundcolour
        panelStd.Left = 15
        panelStd.Top = 50
        panelCombin.Left = 15
        panelCombin.Top = 50
        panelPeltier.Left = 15
        panelPeltier.Top = 50
        ' Reading the constant before the first timer tick means the Sample panel shows it at
        ' once.
        tempconstant = polgetprobeconst()
        lastTemps.Clear()
        ' Only Peltier instruments can switch probes (see picboxSoftD_MouseUp), so selected is
        ' fixed from here on for other instruments.
        If instrument.usepeltier Then
            selected = SELECTED_PRISM
        Else
            selected = SELECTED_SAMPLE
        End If
        Call Me.setuptext(True)
        ' A direct call draws the header at once instead of waiting for the first tick.
        timerUpdateHeader_Tick(sender, e)
        Me.timerUpdateHeader.Enabled = True
    End Sub
    Public Sub displaypanel()
        ' Static start value of 255 matches no slot, so the first call always shows a panel; later
        ' calls do nothing unless selected has changed.
        Static selectedold As Byte = 255
        If selected <> selectedold Then
            panelStd.Visible = False
            panelCombin.Visible = False
            panelPeltier.Visible = False
            ' Combination and Peltier have their own panels, and slots 0 to 4 share panelStd.
            If selected = SELECTED_COMBIN Then
                panelCombin.Visible = True
            ElseIf selected = SELECTED_PELTIER Then
                panelPeltier.Visible = True
            Else
                panelStd.Visible = True
            End If
            ' The B and C labels depend on selected, so they are repainted when the panel changes.
            picboxSoftB.Refresh()
            picboxSoftC.Refresh()
            selectedold = selected
        End If
    End Sub
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        displaypanel()
    End Sub
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Pressing 0 restarts the statistics window without changing the probe.
        If e.KeyChar = "0" Then
            lastTemps.Clear()
        End If
    End Sub
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A synthetic left-button event at 0,0 lets the keys reuse the mouse handlers: key down
        ' only colours the button, and key up runs the action.
        Dim f As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                Call picboxSoftA_MouseDown(sender, f)
            Case Keys.F2, Keys.Up
                Call picboxSoftB_MouseDown(sender, f)
            Case Keys.F3, Keys.Down
                Call picboxSoftC_MouseDown(sender, f)
            Case Keys.F4, Keys.Enter
                Call picboxSoftD_MouseDown(sender, f)
        End Select
    End Sub
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim f As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        If Not buttonheld Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    Call picboxSoftA_MouseUp(sender, f)
                Case Keys.F2, Keys.Up
                    Call picboxSoftB_MouseUp(sender, f)
                Case Keys.F3, Keys.Down
                    Call picboxSoftC_MouseUp(sender, f)
                Case Keys.F4, Keys.Enter
                    Call picboxSoftD_MouseUp(sender, f)
            End Select
        Else
            buttonheld = False
        End If
    End Sub
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        timerTempData.Enabled = False
        timerUpdateHeader.Enabled = False
        ' Setting DialogResult closes the form when it is shown modally; both timers are stopped
        ' first so they do not tick after close.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs) 'edit constant
        ' Slot 0 edits the constant through numin and writes it to the probe; slots 1 to 4 edit
        ' tempconsts; Peltier edits the PID and set constants; Combination does nothing.
        If selected = SELECTED_SAMPLE And Not disablesettings Then
            timerTempData.Enabled = False

            'probe constant
            numin.showdialog(probenames(SELECTED_SAMPLE), "Constant:", tempconstant, 128, "", classnumin.states.dd, classnumin.states.dd)

            ' polsetprobeconst returning True is treated as a failed write, and savenv runs only
            ' when the write succeeded.
            If numin.action = classnumin.actionresults.entered Then
                tempconstant = numin.value
                'update value
                If polsetprobeconst(tempconstant) Then
                    msgpopup.showdialog("System Message", "Error saving to probe.", "Quit,,,", 3, False, False, False, False, False)
                Else
                    pol.savenv()
                End If
                ' pol.collect runs whether or not the write failed, so the next reading reflects
                ' whatever constant the probe now holds.
                pol.collect()
            End If
            timerTempData.Enabled = True
        ElseIf selected < SELECTED_COMBIN And Not disablesettings Then
            ' selected is 1 to 4 here, so scalefactor index 0 to 3 matches the calibration branch
            ' in picboxSoftC_Click.
            numin.showdialog(probenames(selected), "Constant:", tec.tempconsts.scalefactor(selected - 1), 128, "", classnumin.states.dd, classnumin.states.dd)
            If numin.action = classnumin.actionresults.entered Then
                tempconsts.scalefactor(selected - 1) = numin.value
                'update value
                tempconsts.save()
            End If
        ElseIf selected = SELECTED_PELTIER And Not disablesettings Then  ' edit PID
            ' Each dialog in this chain opens only if the one before it was entered. A cancel
            ' leaves numin.action not entered, so every later step is skipped, while values
            ' already entered are kept.
            numin.showdialog("Proportional", "Constant:", tecP, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            If numin.action = classnumin.actionresults.entered Then
                tecP = numin.value
                numin.showdialog("Integral", "Constant:", tecI, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                tecI = numin.value
                numin.showdialog("Differential", "Constant:", tecD, 128, "", classnumin.states.scientificnotation, _
                                 classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                tecD = numin.value
                numin.showdialog("setA_diffToSet", "Constant:", setA_diffToSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setA_diffToSet = numin.value
                numin.showdialog("setA_diffFromSet", "Constant:", setA_diffFromSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setA_diffFromSet = numin.value
                numin.showdialog("setA_slopeToSet", "Constant:", setA_slopeToSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setA_slopeToSet = numin.value
                numin.showdialog("setA_slopeFromSet", "Constant:", setA_slopeFromSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setA_slopeFromSet = numin.value
                numin.showdialog("setA_slopeqty", "Constant:", setA_slopeqty, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setA_slopeqty = numin.value
                numin.showdialog("setB_diffToSet", "Constant:", setB_diffToSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setB_diffToSet = numin.value
                numin.showdialog("setB_diffFromSet", "Constant:", setB_diffFromSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setB_diffFromSet = numin.value
                numin.showdialog("setB_slopeToSet", "Constant:", setB_slopeToSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setB_slopeToSet = numin.value
                numin.showdialog("setB_slopeFromSet", "Constant:", setB_slopeFromSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setB_slopeFromSet = numin.value
                numin.showdialog("setB_slopeqty", "Constant:", setB_slopeqty, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setB_slopeqty = numin.value
                numin.showdialog("setC_diffToSet", "Constant:", setC_diffToSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setC_diffToSet = numin.value
                numin.showdialog("setC_diffFromSet", "Constant:", setC_diffFromSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setC_diffFromSet = numin.value
                numin.showdialog("setC_slopeToSet", "Constant:", setC_slopeToSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setC_slopeToSet = numin.value
                numin.showdialog("setC_slopeFromSet", "Constant:", setC_slopeFromSet, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setC_slopeFromSet = numin.value
                numin.showdialog("setC_slopeqty", "Constant:", setC_slopeqty, 128, "", classnumin.states.scientificnotation, classnumin.states.scientificnotation)
            End If
            If numin.action = classnumin.actionresults.entered Then
                setC_slopeqty = numin.value
            End If
            ' Runs even when the first dialog was cancelled, so it saves whatever values were
            ' entered.
            instrument.save()
        End If
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs) 'calibrate/graph
        Dim resistance1 As Single
        Dim resistance2 As Single
        Dim ratio As Single
        ' Calibration works out a new constant so that the current reading matches a user-entered
        ' aim temperature. Slot 0 writes it to the probe, and slots 1 to 4 store it in tempconsts.
        If selected = SELECTED_SAMPLE And Not disablesettings Then
            timerTempData.Enabled = False
            Dim aimtemp As Single
            Dim polver As Integer
            Dim outofrange As Boolean = False
            timerTempData.Enabled = False
            numin.title = probenames(SELECTED_SAMPLE)
            numin.caption = "Aim Temp:"
            ' The dialog opens pre-filled with a current reading as the suggested aim temperature.
            numin.value = teccontrol.tempdegc(0)
            numin.dform = 34
            numin.minst = classnumin.states.decimalpoint
            numin.maxst = classnumin.states.decimalpoint
            numin.showdialog()
            If numin.action = classnumin.actionresults.entered Then
                Dim tg As Graphics = Me.CreateGraphics
                DrawPopupMessage(tg, "Please wait calibrating...", stdfont, "")
                tg.Dispose()
                aimtemp = numin.value
                ' Expects pol.version to hold a three-digit number at characters 4 to 6; versions
                ' 621 to 624 use the resistance-ratio method, and all others use the direct
                ' temperature ratio.
                polver = CInt(pol.version.Substring(3, 3))
                If polver >= 621 And polver <= 624 Then
                    ' 20000 is what the ratio formula below gives for equal resistances, so the
                    ' probe is set to this mid-range constant and given one second before a fresh
                    ' reading is taken.
                    polsetprobeconst(20000)
                    DozeMS(1000)
                    pol.collect()
                    resistance1 = convertdegctoohm(numin.value, 0.003908, -0.0000005775, 0.0, 100)
                    resistance2 = convertdegctoohm(pol.temps(0), 0.003908, -0.0000005775, 0.0, 100)
                    ' Maps the resistance ratio linearly onto 0 to 40000, since (r - 0.95) ×
                    ' 400000 gives 0.95 → 0, 1.00 → 20000 and 1.05 → 40000. For example, 1.01
                    ' gives 24000.
                    ratio = (resistance1 / resistance2 - 0.95) / ((1.05 - 0.95) / 40000)
                    If ratio >= 0 And ratio <= 40000 Then
                        tempconstant = ratio
                    Else
                        tempconstant = 20000
                        outofrange = True
                    End If
                Else
                    ' Simplifies to aimtemp × tempconstant / reading. For example, aim 25.0 with a
                    ' reading of 25.5 at constant 10000 gives about 9804, which is inside the 9000
                    ' to 11000 window and so is accepted.
                    ratio = aimtemp / (pol.temps(0) / (tempconstant / 10000)) * 10000
                    If ratio > 9000 And ratio < 11000 Then
                        tempconstant = ratio
                    Else
                        tempconstant = 10000
                        outofrange = True
                    End If
                End If
                ' The out-of-range message only informs the user, and the fallback constant is
                ' still written to the probe below.
                If outofrange Then msgpopup.showdialog("System Message", "Constant out of range.", "Quit,,,", 3, False, False, False, False, False)
                If polsetprobeconst(tempconstant) Then
                    msgpopup.showdialog("System Message", "Error saving to probe.", "Quit,,,", 3, False, False, False, False, False)
                Else
                   pol.savenv()
                End If
                pol.collect()
            End If
            timerTempData.Enabled = True
            Exit Sub
        End If
        ' Slots 1 to 4 use the same linear ratio as above. Each resistance uses that sensor's own
        ' calibration coefficients from tecsensorcalib, and the reading is the unscaled
        ' temperature, so the current scale factor does not feed back into the new one.
        If selected > SELECTED_SAMPLE And selected < SELECTED_COMBIN And Not disablesettings Then
            numin.title = probenames(selected)
            numin.caption = "Aim Temp:"
            numin.value = teccontrol.tempdegc(selected - 1) 'read current Aimtemp
            numin.dform = 34
            numin.minst = classnumin.states.decimalpoint
            numin.maxst = classnumin.states.decimalpoint
            numin.showdialog()
            If numin.action = classnumin.actionresults.entered Then
                resistance1 = convertdegctoohm(numin.value, _
                                               tecsensorcalib(selected - 1).A, _
                                               tecsensorcalib(selected - 1).B, _
                                               tecsensorcalib(selected - 1).C, _
                                               tecsensorcalib(selected - 1).Ro)
                resistance2 = convertdegctoohm(tec.teccontrol.tempdegcunscaled(selected - 1), _
                                               tecsensorcalib(selected - 1).A, _
                                               tecsensorcalib(selected - 1).B, _
                                               tecsensorcalib(selected - 1).C, _
                                               tecsensorcalib(selected - 1).Ro)
                ratio = (resistance1 / resistance2 - 0.95) / ((1.05 - 0.95) / 40000)
                ' Outside 0 to 40000 the user is warned and the factor is reset to 20000, the
                ' value that corresponds to equal resistances.
                If ratio >= 0 And ratio <= 40000 Then
                    tec.tempconsts.scalefactor(selected - 1) = ratio
                Else
                    msgpopup.showdialog("System Message", "Constant out of range.", "Quit,,,", 3, False, False, False, False, False)
                    tec.tempconsts.scalefactor(selected - 1) = 20000
                End If
                'update value
                tempconsts.save()
            End If
        ElseIf selected = SELECTED_PELTIER Then 'graph
            ' Both timers are paused while the graph dialog is open and are restarted when it
            ' returns.
            timerTempData.Enabled = False
            timerUpdateHeader.Enabled = False
            MenuServiceCalibrationProbesGraph.ShowDialog()
            timerTempData.Enabled = True
            timerUpdateHeader.Enabled = True
        End If
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs) 'switch polarisation/probe
        ' Cycles through all seven slots, wrapping after Peltier back to Pol Sample, and clears
        ' the statistics so that readings from different probes are not mixed.
        selected += 1
        If selected > SELECTED_PELTIER Then
            selected = 0
        End If
        lastTemps.Clear()
        displaypanel
    End Sub
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)  Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, Me.picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        ' No B or C label is drawn for Combination, which matches its click handlers doing
        ' nothing.
        If selected < SELECTED_COMBIN And Not disablesettings Then
            drawbutton("Const", e.Graphics, Me.picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        ElseIf selected = SELECTED_PELTIER And Not disablesettings Then
            drawbutton("PID", e.Graphics, Me.picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        If selected < SELECTED_COMBIN And Not disablesettings Then
            drawbutton("Calib", e.Graphics, Me.picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        ElseIf selected = SELECTED_PELTIER And Not disablesettings Then
            drawbutton("Graph", e.Graphics, Me.picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        ' Switching is only possible on Peltier instruments, and the Switch label below is drawn
        ' under the same test.
        If instrument.usepeltier Then picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        If instrument.usepeltier Then
            drawbutton("Switch", e.Graphics, Me.picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The same bitmap is redrawn on every tick and handed to the picture box again, so the
        ' header refreshes without creating a new bitmap.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub
    Private Sub timerTempData_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerTempData.Tick
        labStdName.Text = probenames(selected)
        ' Slot 0 is read through pol.collect, and every other slot through collecttempdata.
        If selected = 0 Then
            pol.collect()
        Else
            collecttempdata(0)
        End If
        ' Dropping the oldest reading before adding keeps the window at most 50 long; the list is
        ' never empty below because a reading has just been added.
        If lastTemps.Count = MAXNOOFTEMPS Then lastTemps.RemoveAt(0)
        If selected > 0 Then
            ' The stored reading is the scaled tempdegc value for slots 1 to 6, and Combination
            ' and Peltier also add to the window even though their panels show no statistics.
            lastTemps.Add(teccontrol.tempdegc(selected - 1))
        Else
            lastTemps.Add(pol.temps(0))
        End If
        If selected = SELECTED_COMBIN Then
            ' The Combination panel reads teccontrol index 4 directly; its statistics window holds
            ' the same value, since selected - 1 is also 4.
            labCombinTemp.Text = teccontrol.tempdegc(4).ToString("0.000")
            If Not presserposition() Then
                labCombinPresser.Text = "Up"
            Else : labCombinPresser.Text = "Down"
            End If
        ElseIf selected = SELECTED_PELTIER Then
            ' Peltier readings use teccontrol indices 5 and 6 (control and hot side), alongside
            ' voltages, PCB temperature and fan data from the TEC data blocks.
            labTCont.Text = teccontrol.tempdegc(5).ToString("0.000")
            labTHot.Text = teccontrol.tempdegc(6).ToString("0.000")
            labTAim.Text = teccontrol.taim.ToString("0.000")
            labPrevcount.Text = peltier.prevcount.ToString
            labHeatPot.Text = "-"
            labTECError.Text = "-"
            labVOut.Text = tecdatablockrx.volt(0).ToString("0.0")
            labVOutMon.Text = tecdatablockrx.volt(1).ToString("0.0")
            labTHotLim.Text = teccontrol.thotlimit.ToString("0.000")
            ' Shows three fan values side by side, separated by slashes.
            labFanPower.Text = tecdatablocktx.fanpower.ToString & " / " & peltierfanmaxspeed.ToString & " / " & peltierfanrawspeed.ToString
            labPCBTemp.Text = tecdatablockrx.pcbtemp.ToString
            labTECReset.Text = "-"
        ElseIf selected = SELECTED_SAMPLE Then
            labStdTemp.Text = pol.temps(0).ToString("0.000")
            labStdConst.Text = tempconstant.ToString
            labStdTempRT.Text = "-"

            ' Spread is max minus min over the window. For example, readings 24.98, 25.01 and
            ' 25.03 give a spread of 0.050 and a mean of 25.007.
            labStdSpread.Text = (lastTemps.Max - lastTemps.Min).ToString("0.000")
            labStdMin.Text = lastTemps.Min.ToString("0.000")
            labStdMax.Text = lastTemps.Max.ToString("0.000")
            labStdMean.Text = lastTemps.Average.ToString("0.000")
            labStdCount.Text = lastTemps.Count.ToString
        Else
            ' Slots 1 to 4 show the scaled reading, the tempconsts scale factor for that sensor,
            ' and a value from optics.workings.temprt at the same index.
            labStdTemp.Text = teccontrol.tempdegc(selected - 1).ToString("0.000")
            labStdConst.Text = tempconsts.scalefactor(selected - 1).ToString
            labStdTempRT.Text = optics.workings.temprt(selected - 1).ToString("0.0000")

            labStdSpread.Text = (lastTemps.Max - lastTemps.Min).ToString("0.000")
            labStdMin.Text = lastTemps.Min.ToString("0.000")
            labStdMax.Text = lastTemps.Max.ToString("0.000")
            labStdMean.Text = lastTemps.Average.ToString("0.000")
            labStdCount.Text = lastTemps.Count.ToString

        End If
    End Sub
End Class
