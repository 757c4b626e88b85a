' Runs a modal screen that waits for an RFID tag and pairs it with the user at userindex. Load
' lays out the soft keys, fills the caption with that user's name and starts three timers: one
' redraws the header, one flashes the tag symbol every 500 ms, and one polls the reader. When a
' tag is read, its ten-character id is looked up with users.findtagid, and the dialog closes with
' DialogResult.OK while result says whether the id was stored or already belonged to another
' member. Keyboard keys go to the same handlers as the four soft keys, and closing the form stops
' all timers.
Imports System.Text

Public Class MenuSetupUsersUserPairRFID
    Private WithEvents timerRFIDSymbolFlash As New Timer
    Private presetmenuindex As Integer = 0
    Private headerbitmap As Bitmap = New Bitmap(480, headerheight)
    Public userindex As Integer
    ''' <summary>
    ''' Read after the dialog closes: OK can come with pairsuccessful, notunique, or quit from soft
    ''' key D, so DialogResult alone does not tell the outcome.
    ''' </summary>
    Public result As results
    Public Enum results
        quit
        pairsuccessful
        notunique
    End Enum
    ''' <summary>
    ''' Toggles between 0 and 1 on each flash tick and picks which of two symbol tiles is drawn.
    ''' </summary>
    Private rfidflashingframe As Byte
    ''' <summary>
    ''' When True, the next key release only clears this flag instead of running the soft key's
    ''' MouseUp and click.
    ''' </summary>
    Public buttonheld As Boolean
#Region "Form Control"

    ''' <summary>
    ''' Stops every timer so no tick touches the form, or writes result, while it closes.
    ''' </summary>
    Private Sub MenuSetupUsersUserPairRFID_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        timerRFIDSymbolFlash.Enabled = False
        timerCheckRFID.Enabled = False
        timerUpdateHeader.Enabled = False
    End Sub

 
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics
        g = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()
        Me.BackColor = backgroundcolour
        Dim pretext As StringBuilder = New StringBuilder
        ' The localized template's {0} placeholder receives the user's name.
        labPairRFIDCaption.Text = pretext.AppendFormat(lang.dialogsnext(157, 1), users.member(userindex).name).ToString
        labPairRFIDCaption.Font = stdfont
        labTitle.Text = lang.names(168)
        rfidpurge()

        setuptext(True)
        labTitle.Text = lang.names(168)

        ' Draws the header once now so it is shown before the timer's first tick.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
        ' Mono keeps the last DialogResult into the next ShowDialog, which would stop timerCheckRFID.
        DialogResult = Windows.Forms.DialogResult.None
        timerCheckRFID.Enabled = True
        rfidpurge()
        timerRFIDSymbolFlash.Interval = 500
        timerRFIDSymbolFlash.Enabled = True
        rfidflashingframe = 0

        ' Draws the first frame at once instead of waiting 500 ms; the frame goes from 0 to 1, so
        ' the tile at x 72 shows first.
        timerRFIDSymbolFlash_Tick(Nothing, Nothing)

    End Sub

    Public Sub setuptext(Optional ByVal init As Boolean = False)
        ' Loads preset menu 0 into the title label, then the title text is taken back from
        ' menus.title.
        menus.presetmenu(presetmenuindex, labTitle, init)
        labTitle.Font = stdfont
        labTitle.Text = menus.title
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Key presses become a synthetic left click on the matching soft key, so F1 to F4 and
        ' Escape, Up, Down and Enter show the same pressed colour as a touch.
        Dim clickp As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        Select Case CInt(e.KeyCode)
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, clickp)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, clickp)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, clickp)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, clickp)
            Case Else
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim clickp As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        If buttonheld = False Then
            Select Case CInt(e.KeyCode)
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, clickp)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, clickp)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, clickp)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, clickp)
                Case Else
            End Select
        Else
            buttonheld = False
        End If
    End Sub

#End Region

#Region "Button Events"


    '---Buttons

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        result = results.quit
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Clears the user's stored tag id and closes with OK but result quit, so the pairing is
        ' removed without scanning a new tag.
        users.member(userindex).tagid = ""
        result = results.quit
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub


    '--- Soft Key A

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' The click fires on release, not on press, so MouseDown only changes colour.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    '--- Soft Key B
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Keys B and C draw no label and their click handlers are empty, so on this screen they only
    ''' change colour.
    ''' </summary>
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    '--- Soft Key C


    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub

    '--- Soft Key D

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(9), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

    '--- Timer
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Reuses the single headerbitmap; reassigning Image makes the box show the redrawn
        ' contents.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

#End Region

#Region "Form Paint"

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Clears to the form's background colour before the shared menu frame is drawn over it.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

#End Region

#Region "RFID"

    Private Sub timerCheckRFID_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerCheckRFID.Tick
        Dim rfidnumber As String = ""
        Dim isunique As Boolean = True
        Dim tagarray(15) As Byte
        Dim conflictedmember As Integer
        ' Polling stops during the check so another tick cannot run the same read before this one
        ' finishes.
        timerCheckRFID.Enabled = False
        ' A nonzero status is taken as a tag waiting to be read.
        If Declare_RFM340_DLL.RFID_Status() <> 0 Then
            Declare_RFM340_DLL.RFID_Read(17, tagarray)
            ' The buffer bytes are turned into text and only the first ten characters are kept as
            ' the tag id.
            rfidnumber = convertarrayofbytestostring(tagarray, 1, 12)
            rfidnumber = rfidnumber.Substring(0, 10)
            conflictedmember = 0
            ' A match comes back as a one-based member number, and 0 stays when no member holds
            ' the id. Example: a tag stored on member 3 comes back as 4, becomes 3, and counts as
            ' a conflict unless userindex is 3, where the user is rescanning their own tag.
            users.findtagid(rfidnumber, conflictedmember)
            If conflictedmember > 0 Then
                conflictedmember = conflictedmember - 1
                If conflictedmember <> userindex Then
                    isunique = False
                End If
            End If
            If isunique Then
                users.member(userindex).tagid = rfidnumber
                result = results.pairsuccessful
            Else
                result = results.notunique
            End If
           
            ' Both outcomes close the dialog; result tells them apart.
            DialogResult = Windows.Forms.DialogResult.OK
        End If
        ' Polling resumes only while the dialog is not closing with OK, so a read or soft key D
        ' ends it.
        If DialogResult <> Windows.Forms.DialogResult.OK Then
            timerCheckRFID.Enabled = True
        End If
    End Sub

    Private Sub timerRFIDSymbolFlash_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerRFIDSymbolFlash.Tick
        Dim frame As Bitmap = New Bitmap(picRFIDSymbol.Width, picRFIDSymbol.Height)
        Dim g As Graphics = Graphics.FromImage(frame)
        Dim selrect As Rectangle
        Dim drawrect As Rectangle
        ' XOR with 1 flips the frame between 0 and 1 on each tick.
        rfidflashingframe = rfidflashingframe Xor 1
        g.Clear(backgroundcolour)
        ' Source tiles are 36 by 26 in the resource row at y 78: frame 0 takes x 36 and frame 1
        ' takes x 72, each drawn at (31, 7) in the picture box.
        selrect = New Rectangle((1 + rfidflashingframe) * 36, 78, 36, 26)
        drawrect = New Rectangle(31, 7, 36, 26)
        Using symbols As Bitmap = My.Resources.bm_RFIDsymbols
            g.DrawImage(symbols, drawrect, selrect, GraphicsUnit.Pixel)
        End Using
        ' The previous frame is disposed only after the new one is assigned, so the box never
        ' paints a disposed image.
        Dim oldframe As Image = picRFIDSymbol.Image
        picRFIDSymbol.Image = frame
        If oldframe IsNot Nothing Then oldframe.Dispose()
        g.Dispose()
    End Sub


#End Region

    Private Sub labPairRFIDCaption_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labPairRFIDCaption.ParentChanged

    End Sub
End Class
