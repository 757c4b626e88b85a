''' <summary>
''' Setup - Reading: the reading response (sent to the sensor at once), the Peltier temperature
''' control and the refractometer's network address. Saved on quit when something changed.
''' </summary>
Public Class MenuSetupReading
    Private headerbitmap As New Bitmap(480, headerheight)
    Private stats As New PRILATEC.stats.classStatsForm(Me.ToString)
    Public buttonheld As Boolean
    ''' <summary>
    ''' Settings string taken at load, before any edit, and compared with settings() on quit to
    ''' decide whether to save.
    ''' </summary>
    Private backupsettings As String

    ''' <summary>
    ''' backupsettings is captured before the menu is built, so it holds the values as they were on
    ''' entry.
    ''' </summary>
    Private Sub frmOBDAREX_MenuSetupReading_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = CreateGraphics()
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        BackColor = backgroundcolour
        backupsettings = settings()
        setuptext(True)
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    ' The edited settings as one string, to tell on quit whether anything changed.
    Private Function settings() As String
        ' For example, response 1, mode 0 and an address give "1,0," followed by the address text.
        ' A change to any of the three makes the string differ from backupsettings.
        Return config.read.response.ToString & "," & config.temp.mode.ToString & "," & Convert.ToString(config.read.rfmipaddress)
    End Function

    ''' <summary>
    ''' The temperature entry is added as the third item only when the instrument uses a Peltier, so
    ''' count is 2 or 3. Code that touches item 2 therefore checks count or curpos first.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)
        menus.title = lang.names(17)
        menus.item(0).setup(lang.names(361), 3, "") ' RESPONSE
        menus.item(1).setup(lang.names(363), 1, "") ' REFRACTOMETER ADDRESS
        menus.count = 2
        If instrument.usepeltier Then
            menus.item(2).setup(lang.names(362), 3, "") ' TEMPERATURE CONTROL
            menus.count = 3
        End If
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    Sub menuupdate()
        ' response runs from 0 to 2 and indexes texts 176 to 178; for example, response 2 shows
        ' lang.values(178).
        menus.item(0).value = lang.values(176 + config.read.response)
        menus.item(1).value = Convert.ToString(config.read.rfmipaddress)
        ' Math.Sign shows any positive mode as on: mode 3 gives lang.values(3) and mode 0 gives
        ' lang.values(2). The count test keeps item 2 untouched when no Peltier entry exists.
        If menus.count > 2 Then menus.item(2).value = lang.values(2 + Math.Sign(config.temp.mode))
    End Sub

    Sub menuactions()
        Dim backupmenus As New classmenu
        ' The values from before the action are kept so that, after it, only real changes are sent
        ' to the sensor or the Peltier.
        Dim previousresponse As Integer = config.read.response
        Dim previoustempmode As Integer = config.temp.mode
        Dim i As Integer

        timerUpdateHeader.Enabled = False
        menus.backupto(backupmenus)

        ' Entries with bit 4 set are ignored.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                Select Case menus.curpos
                    Case 0
                        ' A list of three response texts starting at 176.
                        alist.autolist(config.read.response, menus.item(0).name, 176, 3)
                    Case 1
                        ' The address dialog starts on the current address. The result is stored
                        ' only when it closes with the enter action; any other way out keeps the
                        ' old address.
                        ipaddressin.address = config.read.rfmipaddress
                        ipaddressin.title = menus.item(1).name
                        ipaddressin.caption = lang.names(226) & ":"
                        ipaddressin.showdialog()
                        If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then config.read.rfmipaddress = ipaddressin.address
                    Case 2
                        ' The list works on the sign, so it offers just off and on. Writing i back
                        ' stores 0 or 1; a stored mode of 3 left on becomes 1 and so counts as a
                        ' change on quit.
                        i = Math.Sign(config.temp.mode)
                        alist.autolist(i, menus.item(2).name, 2, 2)
                        config.temp.mode = CByte(i)
                End Select
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then
                Select Case menus.curpos
                    Case 0
                        i = config.read.response
                        ' The bounds passed are 0 and 2, matching the three response texts.
                        togglesetting(i, 0, 2, menus.action, 1)
                        config.read.response = CByte(i)
                    Case 2
                        i = Math.Sign(config.temp.mode)
                        togglesetting(i, 0, 1, menus.action, 1)
                        config.temp.mode = CByte(i)
                End Select
                menus.action = classmenu.menuaction.none
            End If
        End If

        ' A new response is sent to the sensor at once; switching the control on sets the
        ' Peltier to the selected method's temperature.
        If config.read.response <> previousresponse Then updatereadresponse()
        ' The setpoint is sent only when control goes from off to on; switching it off sends
        ' nothing from here.
        If config.temp.mode <> 0 And previoustempmode = 0 Then tec.changepeltiersetpoint(methods.selectedmethod.settemp)

        If (menus.action And classmenu.menuaction.quit) <> 0 Then
            ' Both read and temperature settings are saved and a log entry is added whenever the
            ' string differs, even if only one part changed. If nothing changed, the form closes
            ' without saving.
            If settings() <> backupsettings Then
                config.read.save(True)
                config.temp.save(True)
                syslog.add(classsyslog.types.settingschanged, "Reading settings changed.")
            End If
            DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            ' Restoring the menu and then calling menuupdate shows the stored values; for example,
            ' a new address appears in item 1.
            menus.restorefrom(backupmenus)
            menuupdate()
            Dim g As Graphics = CreateGraphics()
            menus.drawmenu(g)
            g.Dispose()
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The menu object turns typed characters into an action; menuactions runs only when one was
    ''' set.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then menuactions()
    End Sub

    ''' <summary>
    ''' Key presses only colour the matching soft button. The action happens on release, in
    ''' menu_KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim ev As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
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
                    ' Left and Right act only on entries with flag bit 2 set.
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
    ''' Soft button A quits, which saves only when something changed.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Moves the cursor up and redraws the menu at once with a temporary Graphics.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Up()
        Dim g As Graphics = CreateGraphics()
        menus.drawmenu(g)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Moves the cursor down and redraws the menu at once.
    ''' </summary>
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

    ''' <summary>
    ''' Friend, so other code in the assembly can press the button.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Releasing the button restores its colour and then performs its click.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picboxSoftA.Paint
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

    ''' <summary>
    ''' Redraws the header from the current title on each tick.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' A full repaint clears to the background, then draws the frame and the menu.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics collected on this form are written when it closes.
        stats.save()
    End Sub
End Class
