''' <summary>
''' Lets the user pick the display language. On load it fills two parallel arrays: the English key
''' of each selectable language and, at the same index, that language's name written in itself.
''' Paint draws those names as a numbered list in one or two columns, and pressing the matching
''' digit loads the language, saves it to the display config and closes the form with OK. The four
''' soft buttons react to mouse or mapped keys only by changing colour, since their click handlers
''' are empty. A timer redraws the title header into a shared bitmap.
''' </summary>
Public Class frmSetupWizardLang
    Dim presetmenuindex As Integer = 0
    ''' <summary>
    ''' Native names, kept index-for-index with availablelanguagesinenglish; Paint draws these,
    ''' while the English array decides fonts and what is loaded.
    ''' </summary>
    Dim availablelanguages() As String
    Dim availablelanguagesinenglish() As String
    Dim selectablelanaguages As Integer
    ''' <summary>
    ''' One 480-pixel-wide bitmap reused by every header redraw instead of allocating a new one per
    ''' tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' When True, the next KeyUp leaves the button looking pressed and clears the flag instead.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics

        ' The layout routine measures with this form's graphics, which are disposed as soon as
        ' layout is done.
        g = Me.CreateGraphics
        Call layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()

        Dim i As Integer
        Me.BackColor = backgroundcolour

        'load in the name of this screen
        labTitle.Text = "Select your language..."

        availablelanguagesinenglish = lang.selectablelanguages_string(True)
        ' Sized to match the English list so each native name lands at the same index as its key.
        ReDim availablelanguages(UBound(availablelanguagesinenglish))
        Dim loadedlanguage As String
        Dim systemlanguages() As String
        Dim translatednames() As String

        ' The active language is saved here because the loop below overwrites lang.loaded and it
        ' must be put back afterwards.
        loadedlanguage = lang.loaded
        systemlanguages = lang.selectablelanguages_string(True)

        ' For each language i, the system is switched to language i and the whole list is fetched
        ' in that language, but only entry i is kept, so each entry is the language's own name for
        ' itself. This relies on every language returning its list in the same order and with at
        ' least as many entries.
        For i = 0 To (systemlanguages.Count - 1)

            'Set the language for the system in question...
            lang.loaded = systemlanguages(i)


            'return the system's name in that language
            translatednames = lang.selectablelanguages_string(False)
            availablelanguages(i) = translatednames(i)

        Next


        'ugh, now set the system back.
        lang.loaded = loadedlanguage


        ' Calling the handler directly draws the header before the first timer tick.
        timerUpdateHeader_Tick(sender, e) 'load in the header now, rather than waiting 1 second.
        timerUpdateHeader.Enabled = True
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        'This is for number buttons, not keycode sensitivity.
        Dim selection As Integer
        ' Digit keys map to list positions: '1' gives 0, '9' gives 8 and '0' gives 9, the entry
        ' numbered 10. Other characters below '1' give a negative value and are ignored by the
        ' range check.
        selection = Asc(e.KeyChar) - Asc("1")
        If e.KeyChar = "0"c Then selection = 9

        ' The index picks an English key, which is what loadlanguage is given; anything beyond the
        ' list, or a non-digit, does nothing.
        If selection >= 0 And selection < availablelanguagesinenglish.Count Then
            '49 is the ascii code at which the menu starts. 
            Call lang.loadlanguage(availablelanguagesinenglish(selection))
            ' The config stores whatever lang.loaded holds after loading, not the raw key.
            config.disp.language = lang.loaded
            config.disp.save(True)
            ' Setting DialogResult closes the form when it was shown with ShowDialog; Load starts
            ' the header timer again when it is shown again.
            timerUpdateHeader.Enabled = False
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

    End Sub
    ''' <summary>
    ''' Keys stand in for the four soft buttons (F1 or Escape for A, F2 or Up for B, F3 or Down for
    ''' C, F4 or Enter for D); the fake mouse event exists only to fit the handler signature.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        'this makes sure that the button corresponding to the key appears pushed.

        'emulate mouse event
        Dim mouseevent As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode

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
        'this makes sure that the button corresponding to the key appears released.
        'emulate mouse event
        Dim mouseevent As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' A held button stays drawn as pressed for one key release, then the flag resets so later
        ' releases restore it normally.
        If buttonheld = False Then
            'Release the specified key.
            Select Case e.KeyCode

                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, mouseevent)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, mouseevent)

                Case Keys.F3, Keys.Down

                    picboxSoftC_MouseUp(sender, mouseevent)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, mouseevent)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    ''' <summary>
    ''' Releasing restores the idle colour and then runs the click handler, so any click action
    ''' would go in picboxSoftA_Click.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        Call picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint

    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint

    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
    End Sub
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles timerUpdateHeader.Tick
        ' The header is redrawn with the current title each tick and the same bitmap is reassigned
        ' so the picture box shows the new drawing.
        Call drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Lists of more than 8 names start at y 55 with rows 35 apart and wrap to x 290 at index 5;
    ''' shorter lists start at y 60, rows 40 apart, and wrap at index 4. For 10 names, indices 0 to
    ''' 4 sit at y 55, 90, 125, 160, 195 on the left and 5 to 9 at the same heights on the right.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        Dim fontofchoice As Font
        Dim westfont As Font
        Dim chinesefont As Font
        Dim koreanfont As Font
        ' All three fonts are created on each paint and disposed at the end, whichever ones the
        ' list actually uses.
        westfont = New Font(stdwestfontface, (15), FontStyle.Regular)
        chinesefont = New Font(stdchinfontface, CSng(15), FontStyle.Regular)
        koreanfont = New Font(stdkorefontface, CSng(15), FontStyle.Regular)

        Dim frowpos As Integer
        Dim fcolpos As Integer

        e.Graphics.Clear(Me.BackColor)

        Call drawmenuframe(e.Graphics, True)

        fcolpos = 50
        frowpos = 60

        If availablelanguages.Count > 8 Then
            frowpos = 55
        End If
        For selectable_no As Integer = 0 To availablelanguages.Count - 1

            If availablelanguages.Count > 8 Then
                If selectable_no = 5 Then
                    fcolpos = 290
                    frowpos = 55
                End If
            Else
                If selectable_no = 4 Then
                    fcolpos = 290
                    frowpos = 60
                End If
            End If


            ' The font is chosen from the English key because the native name may be in a script
            ' the western font cannot show; chinese and japanese share one face.
            If availablelanguagesinenglish(selectable_no) = "chinese" Or availablelanguagesinenglish(selectable_no) = "japanese" Then
                fontofchoice = chinesefont
            ElseIf availablelanguagesinenglish(selectable_no) = "korean" Then
                fontofchoice = koreanfont
            Else
                fontofchoice = westfont
            End If
            ' The number shown is the index plus one, which matches the digit that selects it in
            ' menu_KeyPress (0 for 10).
            e.Graphics.DrawString((selectable_no + 1).ToString & ". " & availablelanguages(selectable_no), fontofchoice, stdbrushblack, fcolpos, frowpos)

            If availablelanguages.Count > 8 Then
                frowpos += 35
            Else
                frowpos += 40
            End If

        Next

        ' Disposing here is safe only because fontofchoice merely aliases one of these three and
        ' is not used after the loop.
        westfont.Dispose()
        chinesefont.Dispose()
        koreanfont.Dispose()

    End Sub


End Class
