' Shows a modal-style message box with a header bitmap, a stock icon, a message and four soft
' buttons, taking everything it shows and its exit flags from the shared msgpopup settings. The
' form reads msgpopup directly rather than keeping its own copies, so the captions, title,
' message, icon and exit flags must be set before it is shown. An outcome is reported by writing
' msgpopup.result and setting DialogResult to OK. That happens either when a soft button with a
' non-empty caption is pressed and released by mouse or by key (F1/Escape, F2, F3, F4, Enter), or
' when the polling timer finds an enabled exit condition.
Imports vb = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.Data.SqlServerCe

Public Class frmOBDAREX_Msgpopup

    ''' <summary>
    ''' One bitmap, 480 pixels wide, is reused for the whole life of the form; each header tick
    ''' redraws it and reassigns it to picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)

#Region "Startup code, drawn form"
    ''' <summary>
    ''' KeyValue of the last accepted KeyDown. KeyUp acts only when its own KeyValue matches, so
    ''' releasing a key whose press this form never accepted does nothing. Load resets it to 0.
    ''' </summary>
    Dim keydownvalue As Integer


    ''' <summary>
    ''' Polls the exit conditions selected by the msgpopup exit flags; its interval is chosen in
    ''' Load.
    ''' </summary>
    Private WithEvents timerReady As New Timer
    Const FRMLOADING_STARTOFLOADING As Byte = 0
    Const FRMLOADING_WAITINGFORTIMER As Byte = 1
    Const FRMLOADING_TIMERTRIGGERED As Byte = 2

    ''' <summary>
    ''' Each enabled flag is tested in turn, and every match overwrites msgpopup.result, so when
    ''' several hold in one tick the last in this order wins. For example, with exitonrfid and
    ''' exitonftdiempty both set, a non-zero RFID status and no FTDI devices, the result is
    ''' exitonftdiempty.
    ''' </summary>
    Private Sub timerReady_Tick() Handles timerReady.Tick
        If msgpopup.exitontick Then
            If tec.intick Then
                msgpopup.result = enumMsgPopupResponses.exitontick
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If msgpopup.exitonrfid Then
            ' Any non-zero RFID_Status ends the popup.
            If Declare_RFM340_DLL.RFID_Status() <> 0 Then
                msgpopup.result = enumMsgPopupResponses.exitonrfid
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If msgpopup.exitonftdiempty Then
            ' Device counts are read afresh for each flag, so with both FTDI flags set the devices
            ' are counted twice per tick.
            If ftdi.noofdevices("") = 0 Then
                msgpopup.result = enumMsgPopupResponses.exitonftdiempty
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If msgpopup.exitonftdisingle Then
            If ftdi.noofdevices("") = 1 Then
                msgpopup.result = enumMsgPopupResponses.exitonftdisingle
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both timers are stopped so that no late tick can overwrite msgpopup.result or redraw the
    ''' header once the form is closing.
    ''' </summary>
    Private Sub frmOBDAREX_Msgpopup_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerReady.Enabled = False
        Me.timerUpdateHeader.Enabled = False
    End Sub

    Private Sub frmOBDAREX_Msgpopup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        keydownvalue = 0
        Me.BackColor = globals.backgroundcolour
        Dim g As Graphics = Me.CreateGraphics
        ' layoutstdobjects gets a temporary Graphics of this form, which is disposed straight
        ' after the call.
        globals.layoutstdobjects(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo, g)
        g.Dispose()
        ' Drawn once here so the header is visible before the first timer interval has passed.
        Me.timerUpdateHeader_Tick(sender, e)
        Me.timerUpdateHeader.Enabled = True
        ' FTDI counting is polled once a second. Because one timer does every check, this slower
        ' rate then also applies to the tick and RFID checks in the same popup; otherwise the
        ' checks run every 250 ms.
        If msgpopup.exitonftdiempty Or msgpopup.exitonftdisingle Then
            timerReady.Interval = 1000
        Else
            timerReady.Interval = 250
        End If
        timerReady.Enabled = True
        ' Clears any press state so no button counts as held until a fresh MouseDown, and restarts
        ' the 100 ms key guard.
        keyuplockout = False
        softKeyDown = "-"
        swSinceLoaded.Reset()
        swSinceLoaded.Start()
    End Sub

#End Region

#Region "update header"
    ''' <summary>
    ''' Redraws the title into the reused header bitmap and hands it back to the picture box.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(Me.headerbitmap, msgpopup.title)
        Me.picboxHeaderInfo.Image = Me.headerbitmap
    End Sub
#End Region


#Region "Key traps"
    ''' <summary>
    ''' Time since Load; key presses in the first 100 ms are refused.
    ''' </summary>
    Private swSinceLoaded As New System.Diagnostics.Stopwatch
    ''' <summary>
    ''' Set by a refused KeyDown and cleared by the next KeyUp, which is also swallowed.
    ''' </summary>
    Private keyuplockout As Boolean = False
    Private Sub frmOBDAREX_Msgpopup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' A key still held from the previous screen, such as an auto-repeating Enter, arrives
        ' within 100 ms. Its repeats keep the lockout set, and its release only clears it, so it
        ' neither presses nor releases a button here.
        If swSinceLoaded.ElapsedMilliseconds < 100 Or keyuplockout Then
            keyuplockout = True
            Exit Sub
        End If
        keydownvalue = e.KeyValue
        ' Keys are routed through the same mouse handlers, so they get the same colour feedback
        ' and the same down/up matching as a click.
        Dim m As New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape                       'a f1 is the trigger for startup
                picboxSoftA_MouseDown(sender, m)
            Case Keys.F2
                picboxSoftB_MouseDown(sender, m)
            Case Keys.F3
                picboxSoftC_MouseDown(sender, m)
            Case Keys.F4
                picboxSoftD_MouseDown(sender, m)

            ' Uses the first of the print, repairs and OK captions found, and IndexOf gives its
            ' slot. For example, an OK caption in slot 3 gives index 3, which maps to button D. If
            ' none of these captions is present, Enter does nothing.
            Case Keys.Enter               'enter treated according to what buttons are present
                If msgpopup.softCaptions.Contains(globals.lang.keyrefs(enumKeyIds.tx_Printing_Fonts_soft5)) Then
                    Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.tx_Printing_Fonts_soft5), 0, msgpopup.softCaptions.Count)
                    picboxSoftX_MouseDown(sender, m, Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.tx_Printing_Fonts_soft5), 0, msgpopup.softCaptions.Count))
                ElseIf msgpopup.softCaptions.Contains(globals.lang.keyrefs(enumKeyIds.mnu_Repairs_soft5)) Then
                    Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.mnu_Repairs_soft5), 0, msgpopup.softCaptions.Count)
                    picboxSoftX_MouseDown(sender, m, Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.mnu_Repairs_soft5), 0, msgpopup.softCaptions.Count))

                ElseIf msgpopup.softCaptions.Contains(globals.lang.keyrefs(enumKeyIds.soft5ok)) Then
                    Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.soft5ok), 0, msgpopup.softCaptions.Count)
                    picboxSoftX_MouseDown(sender, m, Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.soft5ok), 0, msgpopup.softCaptions.Count))
                End If


        End Select
    End Sub

    ''' <summary>
    ''' Maps slot 0, 1 and 2 to buttons A, B and C; any other index goes to D.
    ''' </summary>
    Private Sub picboxSoftX_MouseDown(ByRef sender As Object, ByRef m As System.Windows.Forms.MouseEventArgs, ByVal index As Integer)
        Select Case index
            Case 0
                picboxSoftA_MouseDown(sender, m)
            Case 1
                picboxSoftB_MouseDown(sender, m)
            Case 2
                picboxSoftC_MouseDown(sender, m)
            Case Else
                picboxSoftD_MouseDown(sender, m)
        End Select

    End Sub
    ''' <summary>
    ''' Release counterpart of picboxSoftX_MouseDown, with the same index mapping.
    ''' </summary>
    Private Sub picboxSoftX_MouseUp(ByRef sender As Object, ByRef m As System.Windows.Forms.MouseEventArgs, ByVal index As Integer)
        Select Case index
            Case 0
                picboxSoftA_MouseUp(sender, m)
            Case 1
                picboxSoftB_MouseUp(sender, m)
            Case 2
                picboxSoftC_MouseUp(sender, m)
            Case Else
                picboxSoftD_MouseUp(sender, m)
        End Select

    End Sub

    Private Sub frmOBDAREX_Msgpopup_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If keyuplockout Then
            keyuplockout = False
            Exit Sub
        End If
        ' The release must be the same key that was accepted on KeyDown.
        If keydownvalue = e.KeyValue Then
            Dim m As New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape                       'a f1 is the trigger for startup
                    picboxSoftA_MouseUp(sender, m)
                Case Keys.F2
                    picboxSoftB_MouseUp(sender, m)
                Case Keys.F3
                    picboxSoftC_MouseUp(sender, m)
                Case Keys.F4
                    picboxSoftD_MouseUp(sender, m)

                ' Repeats the same caption search as KeyDown, so press and release reach the same
                ' button as long as the captions are unchanged in between.
                Case Keys.Enter               'enter treated according to what buttons are present
                    If msgpopup.softCaptions.Contains(globals.lang.keyrefs(enumKeyIds.tx_Printing_Fonts_soft5)) Then
                        Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.tx_Printing_Fonts_soft5), 0, msgpopup.softCaptions.Count)
                        picboxSoftX_MouseUp(sender, m, Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.tx_Printing_Fonts_soft5), 0, msgpopup.softCaptions.Count))
                    ElseIf msgpopup.softCaptions.Contains(globals.lang.keyrefs(enumKeyIds.mnu_Repairs_soft5)) Then
                        Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.mnu_Repairs_soft5), 0, msgpopup.softCaptions.Count)
                        picboxSoftX_MouseUp(sender, m, Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.mnu_Repairs_soft5), 0, msgpopup.softCaptions.Count))
                    ElseIf msgpopup.softCaptions.Contains(globals.lang.keyrefs(enumKeyIds.soft5ok)) Then
                        Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.soft5ok), 0, msgpopup.softCaptions.Count)
                        picboxSoftX_MouseUp(sender, m, Array.IndexOf(msgpopup.softCaptions, globals.lang.keyrefs(enumKeyIds.soft5ok), 0, msgpopup.softCaptions.Count))
                    End If
            End Select
        End If
    End Sub
#End Region

#Region "Clicks on buttons for activation"
    ''' <summary>
    ''' Only a button with a caption can answer; a blank slot leaves the form open.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If msgpopup.softCaptions(0).Length > 0 Then
            msgpopup.result = enumMsgPopupResponses.button_A
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub
    Private Sub picboxSoftA_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Same rule as button A, for slot 1.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If msgpopup.softCaptions(1).Length > 0 Then
            msgpopup.result = enumMsgPopupResponses.button_B
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub
    Private Sub picboxSoftB_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Same rule as button A, for slot 2.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If msgpopup.softCaptions(2).Length > 0 Then
            msgpopup.result = enumMsgPopupResponses.button_C
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub
    Private Sub picboxSoftC_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    ''' <summary>
    ''' Same rule as button A, for slot 3.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If msgpopup.softCaptions(3).Length > 0 Then
            msgpopup.result = enumMsgPopupResponses.button_D
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub
    Private Sub picboxSoftD_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

#End Region

    ''' <summary>
    ''' Letter of the button that last took a MouseDown, or "-" after Load. A MouseUp clicks only
    ''' when it matches, so pressing A and releasing over B does nothing.
    ''' </summary>
    Friend softKeyDown As Char
#Region "Soft key A"

    ''' <summary>
    ''' Key presses reach here too, by way of KeyDown.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        Me.picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        ' Only a release on the button that was pressed restores its colour and counts as a click.
        If softKeyDown = "A" Then
            Me.picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
            picboxSoftA_Click(sender, e)
        End If
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' The caption comes from the slot matching this button; A is drawn with the left-hand
        ' shape and D with the right-hand one.
        drawbutton(msgpopup.softCaptions(enumSoftKeyId.A), e.Graphics, Me.picboxSoftA, globals.stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub
#End Region
#Region "Soft key B"
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        Me.picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
        softKeyDown = "B"
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        If softKeyDown = "B" Then
            Me.picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
            picboxSoftB_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        ' B and C both use the middle shape.
        drawbutton(msgpopup.softCaptions(enumSoftKeyId.B), e.Graphics, Me.picboxSoftB, globals.stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
#End Region
#Region "Soft key C"
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        Me.picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
        softKeyDown = "C"
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        If softKeyDown = "C" Then
            Me.picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
            picboxSoftC_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(msgpopup.softCaptions(enumSoftKeyId.C), e.Graphics, Me.picboxSoftC, globals.stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
#End Region
#Region "Soft key D"
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        Me.picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
        softKeyDown = "D"
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        If softKeyDown = "D" Then
            Me.picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
            picboxSoftD_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(msgpopup.softCaptions(enumSoftKeyId.D), e.Graphics, Me.picboxSoftD, globals.stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub
#End Region
    ''' <summary>
    ''' The form paints its own frame, icon and message rather than using controls for them.
    ''' </summary>
    Private Sub frmOBDAREX_Msgpopup_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(backgroundcolour)
        drawmenuframe(e.Graphics, True)
        ' An icon index beyond the image list draws no icon, but the message is still shown.
        If msgpopup.icon < imagelistStockIcons.Images.Count Then
            Dim bmp_image As New Bitmap(imagelistStockIcons.Images(msgpopup.icon))
            Dim imgAttr As New System.Drawing.Imaging.ImageAttributes
            ' The top-left pixel's colour is used as the transparent key, so the icon's background
            ' does not cover the form.
            imgAttr.SetColorKey(bmp_image.GetPixel(0, 0), bmp_image.GetPixel(0, 0))
            Dim destRect As New Rectangle(17, 64, bmp_image.Width, bmp_image.Height)
            e.Graphics.DrawImage(bmp_image, destRect, 0, 0, bmp_image.Width, bmp_image.Height, Drawing.GraphicsUnit.Pixel, imgAttr)
            imgAttr.Dispose()
            bmp_image.Dispose()
        End If
        ' The message is drawn left-aligned and bold inside a fixed 335 by 144 box to the right of
        ' the icon.
        globals.DrawStringLeftAlign(e.Graphics, msgpopup.message, globals.stdfontbold, colourandconnect.stdbrushblack, New RectangleF(115, 72, 335, 144))
    End Sub


    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged
        Dim g As Graphics = Me.CreateGraphics
        ' globals.trimstring is called with a "..." suffix and a width two pixels narrower than
        ' the label, but only when the measured title is wider than the label.
        If g.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            globals.trimstring(g, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
        End If
        g.Dispose()
    End Sub


End Class
