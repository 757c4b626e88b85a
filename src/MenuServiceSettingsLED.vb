' A service screen for the sensor LED, with a two-item menu: set the LED current directly, or run
' an automatic setup toward an entered target. Keys and the four soft-button picture boxes set
' menus.action. menuactions then acts on it, wrapped between menus.backupto and menus.restorefrom,
' and rebuilds the text, refreshes the shown current and redraws. The header is redrawn into one
' bitmap on each timer tick, and the timer is stopped while menuactions runs its dialogs.
Imports System.Math

Public Class MenuServiceSettingsLED

    'control properties
    Dim presetmenuindex As Integer = 0
    ''' <summary>
    ''' Reused on every header tick rather than reallocated; its width is fixed at 480 while its
    ''' height comes from headerheight.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Dim softkeycaption() As String = {"Quit", "Up", "Down", "Select"}
    ''' <summary>
    ''' When set, the next KeyUp only clears this flag, so that key release does not trigger a
    ''' soft-button action.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' The sensor's LED current must be read before setuptext, because setuptext ends with
    ''' menuupdate, which shows polsensor.pol.ledcurrent.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim graph As Graphics = Me.CreateGraphics()

        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, graph)
        ' CreateGraphics returns a new object on each call, so each one is disposed right after
        ' use here and in the redraw paths.
        graph.Dispose()

        Me.BackColor = backgroundcolour

        ' Calling the tick handler directly puts the header on screen at once instead of after the
        ' first timer interval.
        timerUpdateHeader_Tick(sender, e)

        polsensor.pol.getledcurrent(polsensor.pol.ledcurrent)

        setuptext(True)

    End Sub

    Sub menuupdate()
        ' Only item 0 carries a value; item 1 is a plain action entry.
        menus.item(0).value = polsensor.pol.ledcurrent.ToString()
    End Sub

    ''' <summary>
    ''' Every action path runs through here: input dialogs, quitting, and then the text rebuild and
    ''' full redraw.
    ''' </summary>
    Sub menuactions()  'enact required changes before displaying the menu
        Dim menusaved As New classmenu
        ' Paused so the header is not redrawn behind the modal dialogs; it is turned back on as
        ' the last step.
        timerUpdateHeader.Enabled = False
        menus.backupto(menusaved)

        ' A disabled item ignores both selection and left/right, but quit is still checked below.
        If (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then

            If (menus.action And classmenu.menuaction.selected) <> 0 Then  'need input
                numin.title = menus.item(menus.curpos).name
                numin.caption = "Value:"
                numin.note = ""
                numin.dform = classnumin.displaystyles.threedigitsonly
                numin.minst = classnumin.states.negative
                numin.maxst = classnumin.states.negativeexp

                Select Case menus.curpos
                    Case 0 'led current setting
                        ' The dialog opens with the present current, so entering it unchanged
                        ' writes the same value back.
                        numin.value = polsensor.pol.ledcurrent
                        numin.showdialog()
                        If numin.action = classnumin.actionresults.entered Then
                            ' CInt rounds halves to even, so 12.5 becomes 12 and 13.5 becomes 14.
                            ' CByte raises an overflow error outside 0 to 255, so the sensor is
                            ' set and saved only for values in that range.
                            If Round(numin.value) >= 0 AndAlso Round(numin.value) <= 255 Then
                                polsensor.pol.ledcurrent = CInt(numin.value)
                                polsensor.polsetledcurrent(CByte(polsensor.pol.ledcurrent))
                                ' Saving comes only after the sensor has been set, and only for a
                                ' value in range.
                                polsensor.savepolnv()
                            End If
                        End If

                    Case 1 'auto set led current
                        ' The auto-set target starts at 0.5. The entered value is passed as a
                        ' Single to MenuServiceSettingsLEDAuto before that form is shown.
                        numin.value = 0.5
                        numin.showdialog()
                        If numin.action = classnumin.actionresults.entered Then
                            MenuServiceSettingsLEDAuto.aimabsod = CSng(numin.value)

                            MenuServiceSettingsLEDAuto.ShowDialog()
                            ' Saved after the auto form closes, whatever result it returns.
                            polsensor.savepolnv()
                        End If

                End Select
                ' Cleared here so the later dma and quit tests see no leftover selection.
                menus.action = classmenu.menuaction.none

            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then  'leftright
                Dim menuindex As Integer = menus.curpos

                menus.action = classmenu.menuaction.none
            End If
        End If

        If (menus.action And classmenu.menuaction.dma) <> 0 Then


        ElseIf (menus.action And classmenu.menuaction.quit) <> 0 Then

            ' Setting DialogResult on a form shown with ShowDialog closes it and returns Cancel to
            ' the caller.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End If

        menus.restorefrom(menusaved)

        ' setuptext sets toppos and curpos back to 0, so after any action the cursor is on the
        ' first item.
        setuptext()

        menuupdate()
        Dim graph As Graphics = Me.CreateGraphics()

        menus.drawmenu(graph)
        graph.Dispose()
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Rebuilds the whole menu from fixed text: title, both items, an empty dma line, a count of 2
    ''' and both positions at 0. It then fills in the current value.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        menus.title = "LED Settings"

        menus.item(0).setup("LED Current Setting", 1)
        menus.item(1).setup("Auto-Set LED Curret", 0)

        menus.dma = ""

        menus.toppos = 0
        menus.curpos = 0
        menus.count = 2

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()
    End Sub

    Private Sub menu_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        menus.Menu_KeyPress(sender, e)
        ' menus.action is an Integer, so it is true only when nonzero; menuactions runs only if
        ' the key set some action.
        If menus.action Then menuactions()

    End Sub

    ''' <summary>
    ''' Key presses only change the soft button's colour through its MouseDown handler. The action
    ''' itself runs on KeyUp through MouseUp. The mouse arguments are a placeholder left-button
    ''' event at 0,0.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim mevt As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, mevt)

            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, mevt)

            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, mevt)

            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, mevt)

        End Select


    End Sub

    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim mevt As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        If Not buttonheld Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, mevt)

                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, mevt)

                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, mevt)

                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, mevt)

                Case Keys.Left
                    ' Left and Right act only on the current item if it has the haslr flag. They
                    ' bypass the soft buttons and go straight to menuactions.
                    If (menus.item(menus.curpos).flags And classmenu.menuflags.haslr) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If

                Case Keys.Right
                    If (menus.item(menus.curpos).flags And classmenu.menuflags.haslr) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Quit goes through menuactions, so the timer pause, restore and redraw still happen before
    ''' the form closes.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Moving the cursor redraws directly without menuactions, so the position is kept and the
        ' text is not rebuilt.
        menus.Menu_Up()
        Dim graph As Graphics = Me.CreateGraphics()
        menus.drawmenu(graph)
        graph.Dispose()
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.Menu_Down()
        Dim graph As Graphics = Me.CreateGraphics()
        menus.drawmenu(graph)
        graph.Dispose()
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

#Region "Button Events"

    'SOFTA
    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' The click runs on release, after the colour is restored, the same as every other soft
    ''' button.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft button draws its caption from lang.keyrefs with the shared font, pen and
        ' brush.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    'SOFT B

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


    'SOFT C

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    'SOFT D

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

#End Region

    ''' <summary>
    ''' Redraws the header with the current title into the shared bitmap and sets it again as the
    ''' picture box image.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' A full repaint clears to the background colour, draws the frame and then the menu, so the
    ''' menu is drawn on top of a clean frame.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)

    End Sub
End Class
