' A settings screen for the date format and the summertime flag, driven by four soft buttons and
' the keyboard. Load snapshots config.datetime into backupdatetime and last_summertime, presets
' the shared menus object and fills in the displayed values. Key and button events set
' menus.action and then call menuactions. menuactions applies the change, moves the system clock
' by one hour when the summertime flag has changed, and on quit saves the config only if it
' differs from the snapshot. A timer redraws the header, and it is paused while an action runs.
Imports PRILATEC.classalist
Imports PRILATEC.Declare_RFM340_DLL
Imports PRILATEC.globals
Imports PRILATEC.classconfig
Imports PRILATEC.colourandconnect

Public Class MenuSetupSystemTime
    ''' <summary>
    ''' Index passed to menus.presetmenu to select this screen's menu layout and title.
    ''' </summary>
    Private presetmenuindex As Integer = 9
    ''' <summary>
    ''' Snapshot of the date/time settings taken at load; on quit it decides whether anything is
    ''' saved and whether a format change is logged.
    ''' </summary>
    Private backupdatetime As New classdatetime
    ''' <summary>
    ''' Summertime value the system clock was last adjusted for. It is updated only after
    ''' SetSystemTime returns without throwing, so a failed adjustment is attempted again on the
    ''' next action.
    ''' </summary>
    Private last_summertime As Byte
    ''' <summary>
    ''' Reused on every timer tick instead of allocating a new bitmap.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    Private stats As New PRILATEC.stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' If set when a key is released, that release only clears it and fires no button action.
    ''' </summary>
    Public buttonheld As Boolean


    ''' <summary>
    ''' The order matters: the snapshot must be taken before any edit so quit can detect changes,
    ''' and the menu must be preset before menuupdate writes item values.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim graphics As Drawing.Graphics = Me.CreateGraphics
        Call layoutstdobjects(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo, graphics)
        graphics.Dispose()
        Me.BackColor = backgroundcolour

        config.datetime.copycontents(backupdatetime)
        last_summertime = config.datetime.summertime

        menus.presetmenu(presetmenuindex, Me.labTitle, True)
        Me.labTitle.Text = menus.title
        menuupdate()

        ' One immediate tick so the header is drawn without waiting for the first timer interval.
        Call timerUpdateHeader_Tick(sender, e)
        Me.timerUpdateHeader.Enabled = True
    End Sub


    'Subroutines for menu actions.
    Public Sub menuupdate()
        ' Numeric settings map to language strings by offset. Format 0 or 1 shows lang.values(27)
        ' or (28), and summertime 0 or 1 shows values(2) or (3), matching the offsets and count of
        ' 2 passed to alist.autolist.
        menus.item(0).value = lang.values(27 + config.datetime.format)
        menus.item(1).value = lang.values(2 + config.datetime.summertime)
    End Sub

    ''' <summary>
    ''' Handles whatever menus.action holds, then either finishes the screen on quit or restores and
    ''' redraws the menu.
    ''' </summary>
    Public Sub menuactions()
        Dim backupmenu As New classmenu

        Dim newtime As Date

        Dim newsystemtime As SYSTEMTIME
        Dim success As Boolean
        Dim graphics As System.Drawing.Graphics

        ' Header updates stop while lists or dialogs may be shown; the timer is re-enabled only in
        ' the redraw path at the end.
        timerUpdateHeader.Enabled = False
        ' Snapshot of the shared menus state, restored before redrawing in the non-quit path.
        menus.backupto(backupmenu)

        ' Only items whose flags lack the bit value 4 are acted on; other items fall through to
        ' the summertime check and the quit/redraw handling.
        Select Case (menus.item(menus.curpos).flags And 4)
            Case 0
                If (menus.action And classmenu.menuaction.selected) Then
                    Select Case menus.curpos
                        Case 0
                            ' Lets the user pick the format from the two strings starting at
                            ' lang.values(27).
                            alist.autolist(config.datetime.format, menus.item(menus.curpos).name, 27, 2)
                        Case 1
                            alist.autolist(config.datetime.summertime, menus.item(menus.curpos).name, 2, 2)
                        Case 2
                            ' Item 2 opens the separate time-setting dialog modally.
                            MenuSetupSystemTimeSet.ShowDialog()
                    End Select

                    menus.action = classmenu.menuaction.none 'performed the action associated with selected,
                    'so stop the selected flag being spotted by the next key.
                Else
                    If (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) Then
                        Select Case menus.curpos
                            Case 0
                                ' Steps the setting within the range 0 to 1 in the direction given
                                ' by the left or right action.
                                togglesetting(config.datetime.format, 0, 1, menus.action)
                            Case 1
                                togglesetting(config.datetime.summertime, 0, 1, menus.action)
                        End Select
                        ' Clearing the action also means the quit branch below cannot be taken for
                        ' this key.
                        menus.action = classmenu.menuaction.none
                    End If
                End If
        End Select

        'Apply changes to summertime that demand immediate action.
        If config.datetime.summertime <> last_summertime Then

            ' Example: summertime switched on at 14:30 gives 15:30, and switched off gives 13:30.
            ' The shift is applied once, because last_summertime is then brought into line.
            newtime = Now

            If config.datetime.summertime = 0 Then
                newtime = newtime.AddHours(-1)
            Else
                newtime = newtime.AddHours(1)
            End If

            ' Each field is copied from the adjusted Date into the structure passed to
            ' SetSystemTime.
            newsystemtime.Day = newtime.Day
            newsystemtime.Month = newtime.Month
            newsystemtime.Year = newtime.Year
            newsystemtime.Hour = newtime.Hour
            newsystemtime.Minute = newtime.Minute
            newsystemtime.Second = newtime.Second

            Try

                success = SetSystemTime(newsystemtime)
                ' Set only after SetSystemTime returns; its Boolean result is not consulted here.
                last_summertime = config.datetime.summertime

                syslog.add(classsyslog.types.settingchange, "Summertime setting changed.")
            Catch

                ' An exception leaves last_summertime unchanged and shows the clock error popup.
                msgpopup.showdialog( _
                    lang.dialogs(9), _
                            "Clock error", _
                            "Quit,,,", _
                            3, _
                    False, False, False, False, False)
            End Try

        End If

        ' When the dma bit is set, neither the quit path nor the restore-and-redraw path runs, so
        ' the timer stays disabled.
        If (menus.action And classmenu.menuaction.dma) Then
        Else
            If (menus.action And classmenu.menuaction.quit) Then
                ' Saves only when a setting differs from the load-time snapshot; a format change
                ' is also logged with its uppercased name.
                If (config.datetime.different(backupdatetime)) Then

                    If config.datetime.format <> backupdatetime.format Then
                        syslog.add(classsyslog.types.settingchange, "Date format changed to " & lang.values(27 + config.datetime.format).ToUpper & ".")
                    End If

                    config.datetime.save()
                End If
                ' Setting DialogResult closes the form when it is shown modally.
                DialogResult = Windows.Forms.DialogResult.Cancel
            Else
                ' Put back the saved menu state, refresh the values and redraw immediately rather
                ' than waiting for a paint.
                menus.restorefrom(backupmenu)
                menuupdate()
                graphics = Me.CreateGraphics
                menus.drawmenu(graphics)
                graphics.Dispose()

                timerUpdateHeader.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' menus interprets the character and sets menus.action; any nonzero action is then handled by
    ''' menuactions.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender, e)
        If CInt(menus.action) Then menuactions()
    End Sub

    'Special button handlers that allow buttons to be held and run down.
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' KeyDown only shows the matching soft button as pressed; the action happens on release in
        ' menu_KeyUp. Escape, Up, Down and Enter are aliases for F1 to F4.
        Dim m As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                Call Me.picboxSoftA_MouseDown(sender, m)
            Case Keys.F2, Keys.Up
                Call Me.picboxSoftB_MouseDown(sender, m)
            Case Keys.F3, Keys.Down
                Call Me.picboxSoftC_MouseDown(sender, m)
            Case Keys.F4, Keys.Enter
                Call Me.picboxSoftD_MouseDown(sender, m)
        End Select
    End Sub

    ''' <summary>
    ''' Releasing a mapped key triggers the soft button's MouseUp, which performs its click.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim m As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        If Me.buttonheld Then
            Me.buttonheld = False
        Else

            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    Call Me.picboxSoftA_MouseUp(sender, m)
                Case Keys.F2, Keys.Up
                    Call Me.picboxSoftB_MouseUp(sender, m)
                Case Keys.F3, Keys.Down
                    Call Me.picboxSoftC_MouseUp(sender, m)
                Case Keys.F4, Keys.Enter
                    Call Me.picboxSoftD_MouseUp(sender, m)
                Case Keys.Left
                    ' Flags bit value 2 marks items that accept left/right adjustment; on other
                    ' items these keys do nothing.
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
        End If
    End Sub

    ''' <summary>
    ''' Soft button A is quit; menuactions saves any changes and closes the form.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Soft button B moves the cursor up and redraws the menu at once.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim graphics As Drawing.Graphics

        menus.Menu_Up()
        graphics = Me.CreateGraphics
        menus.drawmenu(graphics)
        graphics.Dispose()
    End Sub
    ''' <summary>
    ''' Soft button C moves the cursor down and redraws the menu at once.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim graphics As Drawing.Graphics

        menus.Menu_Down()
        graphics = Me.CreateGraphics
        menus.drawmenu(graphics)
        graphics.Dispose()
    End Sub
    ''' <summary>
    ''' Soft button D selects the current item.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    ''' <summary>
    ''' The click runs on release, so a press can be cancelled visually only by the colour change on
    ''' MouseDown.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, Me.picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, Me.picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, Me.picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, Me.picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

    ''' <summary>
    ''' Redraws the header bitmap with the current title and reassigns it to the picture box so the
    ''' new content is shown.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, Me.labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Full repaint: clear, frame, then the menu from the shared menus state.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub
    ''' <summary>
    ''' Key statistics gathered during this screen are written when the form closes.
    ''' </summary>
    Private Sub MenuSetupSystemTime_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        stats.save()
    End Sub
End Class
