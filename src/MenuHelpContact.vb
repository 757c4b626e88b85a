''' <summary>
''' Shows the program's contact details as three fixed pages of images, with soft buttons C and D to
''' page back and forth and soft button A to close the form. On load it picks custom PNGs from the
''' SD card, but only if all three exist and each matches its built-in resource's size; otherwise
''' every page uses the built-in images. The page field is the shared state: the paging handlers
''' change it, drawContactDetails picks the image from it, and the C and D paint handlers use it to
''' hide a label when that direction has no further page. Keyboard keys are routed to the same
''' mouse-down and mouse-up handlers, so the keys and the touch buttons behave the same.
''' </summary>
Public Class MenuHelpContact

    ' this is a menu form, as such it will be used to replace the controls on the main UI form.
    Dim headerbitmap As New Bitmap(480, globals.headerheight)
    Dim bmcustom0 As Bitmap
    Dim bmcustom1 As Bitmap
    Dim bmcustom2 As Bitmap
    Dim custombitmap As Boolean
    ''' <summary>
    ''' Only 0, 1 or 2 are used; the C and D click handlers keep it within that range.
    ''' </summary>
    Dim page As Byte = 0 ' page of contact details currently being displayed
    Public buttonheld As Boolean
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' this handy function sets control layouts for standard menu forms.
        Dim g As Graphics = CreateGraphics()
        ' The Graphics object comes from CreateGraphics, so it is disposed as soon as the layout
        ' call is done.
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        BackColor = globals.backgroundcolour
        labTitle.Text = globals.lang.names(5)
        ' Reset on every load, so reopening the form always starts on the first page with the
        ' built-in images until the checks below pass.
        page = 0
        custombitmap = False
        If System.IO.File.Exists("\SDMemory\PRILATEC\User\Pictures\contactinfo0.png") Then
            bmcustom0 = New Bitmap("\SDMemory\PRILATEC\User\Pictures\contactinfo0.png")
            ' A custom image counts only if its width and height equal the built-in page's, so it
            ' fills the same area below the header.
            If bmcustom0.Width = My.Resources.Resources.bm_contactinfo0.Width And bmcustom0.Height = My.Resources.Resources.bm_contactinfo0.Height Then
                custombitmap = True
            Else
                custombitmap = False
            End If
            If System.IO.File.Exists("\SDMemory\PRILATEC\User\Pictures\contactinfo1.png") Then
                bmcustom1 = New Bitmap("\SDMemory\PRILATEC\User\Pictures\contactinfo1.png")
                ' Combined with And, so one missing or wrongly sized page (for example, a
                ' mismatched contactinfo0) keeps custombitmap False for all three pages.
                custombitmap = custombitmap And bmcustom1.Width = My.Resources.Resources.bm_contactinfo1.Width And bmcustom1.Height = My.Resources.Resources.bm_contactinfo1.Height
            Else
                custombitmap = False
            End If
            If System.IO.File.Exists("\SDMemory\PRILATEC\User\Pictures\contactinfo2.png") Then
                bmcustom2 = New Bitmap("\SDMemory\PRILATEC\User\Pictures\contactinfo2.png")
                custombitmap = custombitmap And bmcustom2.Width = My.Resources.Resources.bm_contactinfo2.Width And bmcustom2.Height = My.Resources.Resources.bm_contactinfo2.Height
            Else
                custombitmap = False
            End If
        Else
            ' The second folder is checked only when contactinfo0 is absent from the User folder,
            ' so the two folders are never mixed.
            If System.IO.File.Exists("\SDMemory\PRILATEC\Pictures\contactinfo0.png") Then
                bmcustom0 = New Bitmap("\SDMemory\PRILATEC\Pictures\contactinfo0.png")
                If bmcustom0.Width = My.Resources.Resources.bm_contactinfo0.Width And bmcustom0.Height = My.Resources.Resources.bm_contactinfo0.Height Then
                    custombitmap = True
                Else
                    custombitmap = False
                End If
                If System.IO.File.Exists("\SDMemory\PRILATEC\Pictures\contactinfo1.png") Then
                    bmcustom1 = New Bitmap("\SDMemory\PRILATEC\Pictures\contactinfo1.png")
                    custombitmap = custombitmap And bmcustom1.Width = My.Resources.Resources.bm_contactinfo1.Width And bmcustom1.Height = My.Resources.Resources.bm_contactinfo1.Height
                Else
                    custombitmap = False
                End If
                If System.IO.File.Exists("\SDMemory\PRILATEC\Pictures\contactinfo2.png") Then
                    bmcustom2 = New Bitmap("\SDMemory\PRILATEC\Pictures\contactinfo2.png")
                    custombitmap = custombitmap And bmcustom2.Width = My.Resources.Resources.bm_contactinfo2.Width And bmcustom2.Height = My.Resources.Resources.bm_contactinfo2.Height
                Else
                    custombitmap = False
                End If
            End If
        End If
        ' tasks
        timerUpdateHeader_Tick(sender, e)
        ' start timers
        timerUpdateHeader.Enabled = True

    End Sub
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' this gets automatically called for control A B C D buttons of an active menu. Global like other generic events here.
        ' we will simulate clicks of the buttons
        Dim ex As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' F1/Escape press A, F2/Up press B, F3/Down press C and F4/Enter press D; a press only
        ' sets the down colour.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, ex)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, ex)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, ex)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, ex)
        End Select
    End Sub
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' this gets automatically called for control A B C D buttons of an active menu. Global like other generic events here.
        ' we will simulate clicks of the buttons
        Dim ex As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' When buttonheld is set, this one key release is swallowed and the flag is cleared, so
        ' the button's click action does not run.
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, ex)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, ex)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, ex)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, ex)
            End Select
        Else
            buttonheld = False
        End If
    End Sub
    ''' <summary>
    ''' The header timer is stopped first; setting DialogResult then closes the form when it is
    ''' shown modally.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        timerUpdateHeader.Enabled = False
        Me.DialogResult = DialogResult.OK
    End Sub
    ''' <summary>
    ''' Button B has no action; its paint handler draws it with an empty label.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' At page 0 this does nothing, which matches the C label being hidden there.
        If page > 0 Then
            page = page - 1
            Dim g As Graphics = CreateGraphics()
            drawContactDetails(g)
            g.Dispose()
            ' Repainting C and D re-runs their paint handlers, so a label appears or disappears to
            ' match the new page.
            picboxSoftC.Refresh()
            picboxSoftD.Refresh()
        End If
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Example: page goes from 0 to 1 to 2; at 2 further presses are ignored and the D label is
        ' no longer drawn.
        If page < 2 Then
            page = page + 1
            Dim g As Graphics = CreateGraphics()
            drawContactDetails(g)
            g.Dispose()
            picboxSoftC.Refresh()
            picboxSoftD.Refresh()
        End If
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        ' The release sets the up colour and then runs the click action, so a press with no
        ' release does nothing.
        picboxSoftA_Click(sender, e)

    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)

    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton("", e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        ' Label is drawn only when there is an earlier page to go back to.
        If page > 0 Then drawbutton(globals.lang.keyrefs(26), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        ' Label is drawn only when there is a later page; page 2 is the last.
        If page < 2 Then drawbutton(globals.lang.keyrefs(22), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

    ''' <summary>
    ''' Polled on a timer rather than driven by events, so it runs on the UI thread with no
    ''' cross-thread invoke.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' update the header. cheaper this way instead of listening for modbus coil changes.
        ' it avoids an invoke and extra events to push to the form.
        drawHeader(headerbitmap, labTitle.Text)
        ' The same bitmap object is assigned each time after being redrawn in place.
        picboxHeaderInfo.Image = headerbitmap
    End Sub
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim g As Graphics = e.Graphics
        ' The frame is drawn first, so the contact image painted next lies on top of it.
        drawmenuframe(g, True)
        drawContactDetails(g)
    End Sub
    ''' <summary>
    ''' Called from the form's Paint handler and directly after each page change; the image is
    ''' placed at x 0 and 4 pixels below the header.
    ''' </summary>
    Private Sub drawContactDetails(ByRef g As Graphics)
        ' draws the contact details on screen.
        If page = 0 Then
            ' When custombitmap is True all three custom bitmaps were loaded, so none of them is
            ' Nothing here.
            If custombitmap Then
                g.DrawImage(bmcustom0, 0, globals.headerheight + 4)
            Else
                g.DrawImage(My.Resources.Resources.bm_contactinfo0, 0, globals.headerheight + 4)
            End If

        ElseIf page = 1 Then
            If custombitmap Then
                g.DrawImage(bmcustom1, 0, globals.headerheight + 4)
            Else
                g.DrawImage(My.Resources.Resources.bm_contactinfo1, 0, globals.headerheight + 4)
            End If
        Else
            ' Any page value other than 0 or 1 shows the third page.
            If custombitmap Then
                g.DrawImage(bmcustom2, 0, globals.headerheight + 4)
            Else
                g.DrawImage(My.Resources.Resources.bm_contactinfo2, 0, globals.headerheight + 4)
            End If

        End If
    End Sub

End Class
