''' <summary>
''' Lets the user read and set the device clock through ten single-digit text boxes: two each for
''' hour, minute and three date fields, with captions taken from the language tables in the
''' configured day and month order. Load lays out the standard soft buttons, fills the boxes from
''' the current time through updatetimedate, and starts the header timer, which redraws a shared
''' back-buffer bitmap on each tick. Keys and the four soft buttons share one path: key down
''' recolours a button, and key up or mouse up restores the colour and runs that button's Click
''' handler. Button D reassembles the digits into a SYSTEMTIME, range-checks it and passes it to
''' SetLocalTime, closing with OK on success. Button A closes without setting the clock, and button
''' C reloads the current time.
''' </summary>
Public Class MenuSetupSystemTimeSet


    ''' <summary>
    ''' Created once and redrawn on every header tick, rather than allocating a new bitmap per tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)   'Used as the back buffer for the header bitmap
    ''' <summary>
    ''' Only menu_KeyUp reads this flag: while it is True, the next key-up is ignored and the flag
    ''' is reset, so one release skips its button action. Nothing in this class sets it to True.
    ''' </summary>
    Public buttonheld As Boolean   'If a button is double pressed (from refocusing the form) we don't want to do anything

    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        'OS 1.49
        Dim g As Graphics = Me.CreateGraphics
        ' A temporary Graphics from the form is lent to layoutstdobjects and disposed straight
        ' after, since it is not kept.
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, _
        picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()

        'NEW 1.49
        Me.BackColor = backgroundcolour


        'OS 1.48
        labTitle.Text = lang.names(38)
        ' The instruction text is two language entries joined with no separator.
        labInstructions.Text = lang.dialogs(16) & lang.dialogs(17)
        labInstructions.Font = stdfont



        ' The boxes are filled before focus goes to the first hour digit, so editing starts from
        ' the current time.
        updatetimedate()
        txtHour0.Focus()

        ' Drawing the header once here shows it before the timer's first tick.
        timerUpdateHeader_Tick(sender, e)

        timerUpdateHeader.Enabled = True

    End Sub

    ''' <summary>
    ''' Builds the captions above the ten digit boxes and fills the boxes from the current time. It
    ''' runs on load and from button C to discard edits.
    ''' </summary>
    Sub updatetimedate()

        'NEW 1.49
        Dim timer As DateTime = Now
        Dim time As String

        ' The format caption is indexed from entry 27 by the configured format value, so the enum
        ' values must line up with consecutive language entries.
        Dim datetimeformat As String = lang.values(27 + config.datetime.format)
        ' A five-character format such as "a/b/c" is widened by doubling its first, third and
        ' fifth characters to "aa/bb/cc", giving one caption character per digit box. Any other
        ' length is used unchanged.
        If datetimeformat.Length = 5 Then
            datetimeformat = datetimeformat.Substring(0, 1) _
            & datetimeformat.Substring(0, 1) _
            & datetimeformat.Substring(1, 1) _
            & datetimeformat.Substring(2, 1) _
            & datetimeformat.Substring(2, 1) _
            & datetimeformat.Substring(3, 1) _
            & datetimeformat.Substring(4, 1) _
            & datetimeformat.Substring(4, 1)
        End If

        ' The prefix and a space put the date at index 6, so the lines below assume a
        ' five-character prefix followed by an eight-character date. For example, "xx:yy" plus
        ' "aa/bb/cc" gives "xx:yy aa/bb/cc": characters 0, 1, 3 and 4 label the time boxes, and 6,
        ' 7, 9, 10, 12 and 13 label the date boxes. A shorter string makes Substring throw.
        datetimeformat = lang.values(159) & " " & datetimeformat

        SetDateTimeLabel(labTimeA0, datetimeformat.Substring(0, 1))
        SetDateTimeLabel(labTimeA1, datetimeformat.Substring(1, 1))
        SetDateTimeLabel(labTimeB0, datetimeformat.Substring(3, 1))
        SetDateTimeLabel(labTimeB1, datetimeformat.Substring(4, 1))

        SetDateTimeLabel(labDateA0, datetimeformat.Substring(6, 1))
        SetDateTimeLabel(labDateA1, datetimeformat.Substring(7, 1))
        SetDateTimeLabel(labDateB0, datetimeformat.Substring(9, 1))
        SetDateTimeLabel(labDateB1, datetimeformat.Substring(10, 1))
        SetDateTimeLabel(labDateC0, datetimeformat.Substring(12, 1))
        SetDateTimeLabel(labDateC1, datetimeformat.Substring(13, 1))

        ' The value string uses the same 14-character layout as the captions. For example, 9:05 on
        ' day 3 of month 2 with ddmm_yyyy, in a year ending 24, gives "09:05 03/02/24".
        time = timer.Hour.ToString("00") & ":" & timer.Minute.ToString("00") & " "
        ' For any other format, day and month swap places, so the txtDay boxes hold the month and
        ' the txtMon boxes hold the day. picboxSoftD undoes the same swap.
        If config.datetime.format = enumdatetimeformats.ddmm_yyyy Then
            time = time & timer.Day.ToString("00") & "/" & timer.Month.ToString("00")
        Else
            time = time & timer.Month.ToString("00") & "/" & timer.Day.ToString("00")
        End If
        ' Mid from position 3 keeps only the last two digits of the four-digit year.
        time = time & "/" & Mid(timer.Year.ToString("0000"), 3)

        ' Each box receives one character, skipping the separators at indexes 2, 5, 8 and 11.
        txtHour0.Text = time.Substring(0, 1)
        txtHour1.Text = time.Substring(1, 1)
        txtMin0.Text = time.Substring(3, 1)
        txtMin1.Text = time.Substring(4, 1)
        txtDay0.Text = time.Substring(6, 1)
        txtDay1.Text = time.Substring(7, 1)
        txtMon0.Text = time.Substring(9, 1)
        txtMon1.Text = time.Substring(10, 1)
        txtYear0.Text = time.Substring(12, 1)
        txtYear1.Text = time.Substring(13, 1)

    End Sub
    Private Sub SetDateTimeLabel(ByRef lab As Label, ByVal text As String)

        lab.Text = text
        lab.Font = stdfont

    End Sub

#Region "Focus and Key Handlers"

    ''' <summary>
    ''' Maps keyboard and hardware keys onto the soft buttons' pressed colour only; the action
    ''' itself runs on key up. Back and Delete are marked handled, both here and in menu_KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        ' A synthetic left-button event lets the key path reuse the mouse handlers, which do not
        ' read its coordinates.
        Dim me_left_down_ As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, me_left_down_)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, me_left_down_)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, me_left_down_)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, me_left_down_)
            Case Keys.Back, Keys.Delete
                e.Handled = True
        End Select

    End Sub
    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        Dim me_left_down_ As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        ' When buttonheld is set, this release is skipped once and the flag is cleared, so the
        ' next release acts normally.
        If buttonheld = False Then

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, me_left_down_)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, me_left_down_)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, me_left_down_)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, me_left_down_)
                Case Keys.Back, Keys.Delete
                    e.Handled = True
            End Select

        Else

            buttonheld = False

        End If

    End Sub

#End Region

#Region "Button Click Events"

    ''' <summary>
    ''' Stops the header timer, then sets DialogResult, which closes a form shown with ShowDialog.
    ''' The clock is not written.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        txtHour0.Focus()

        'NEW 1.49
        timerUpdateHeader.Enabled = False

        'OS 1.49
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    ''' <summary>
    ''' Discards edits by reloading the current time into all ten boxes.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        updatetimedate()
        txtHour0.Focus()

    End Sub
    ''' <summary>
    ''' Rebuilds a SYSTEMTIME from the two-digit boxes, validates it and sets the local clock. On
    ''' any failure the form stays open and shows an error popup.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Fields not assigned below, such as wSecond and wDayOfWeek, stay zero from the new
        ' structure, so the clock is set to the start of the entered minute.
        Dim timer As New SYSTEMTIME, retval As Boolean
        ' Reverses the swap made in updatetimedate: outside ddmm_yyyy, the txtMon boxes hold the
        ' day.
        If config.datetime.format = enumdatetimeformats.ddmm_yyyy Then
            timer.wDay = Convert.ToByte(txtDay0.Text & txtDay1.Text)
            timer.wMonth = Convert.ToByte(txtMon0.Text & txtMon1.Text)
        Else
            timer.wDay = Convert.ToByte(txtMon0.Text & txtMon1.Text)
            timer.wMonth = Convert.ToByte(txtDay0.Text & txtDay1.Text)
        End If
        ' Only two year digits are entered, so adding 2000 limits years to 2000 through 2099.
        timer.wYear = 2000 + Convert.ToByte(txtYear0.Text & txtYear1.Text)

        timer.wHour = Convert.ToByte(txtHour0.Text & txtHour1.Text)
        timer.wMinute = Convert.ToByte(txtMin0.Text & txtMin1.Text)
        timer.wMilliseconds = 0

        'Check the values are valid
        Dim allOK As Boolean = False
        Dim daysInMonth As Integer
        ' Month is checked first because DateTime.DaysInMonth throws for a month outside 1 to 12.
        ' The day limit then depends on the entered year, so day 29 of month 2 passes only in a
        ' leap year.
        If timer.wMonth >= 1 And timer.wMonth <= 12 Then
            daysInMonth = DateTime.DaysInMonth(timer.wYear, timer.wMonth)
            If timer.wDay >= 1 And timer.wDay <= daysInMonth Then
                If timer.wHour >= 0 And timer.wHour <= 23 Then
                    If timer.wMinute >= 0 And timer.wMinute <= 59 Then
                        allOK = True
                    End If
                End If
            End If
        End If
        ' Invalid values show a popup and return before the clock is touched, leaving the user's
        ' digits in place for correction.
        If Not allOK Then
            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(568, 1), lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False)
            Exit Sub
        End If

        Try

            ' SetLocalTime treats the values as local time, so no time zone conversion is done
            ' here.
            retval = SetLocalTime(timer)
            If retval = True Then
                'NEW 1.49
                syslog.add(classsyslog.types.information, "Clock set.")
                'OS 1.49
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(18), lang.keyrefsmuli(1, 0, 0, 0), 2, False, False, False, False, False)
                ' Success closes the dialog, and retval stays True, so the error branch below is
                ' skipped.
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If

        Catch

            ' An exception from the native call is treated like a False return and reported below.
            retval = False

        End Try

        If retval = False Then
            'NEW 1.49
            syslog.add(classsyslog.types.errors, "An error occurred whilst setting the clock.")
            'OS 1.49
            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(19, 1), lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False)
        End If

    End Sub

#End Region

#Region "Control Paint Events"

    ''' <summary>
    ''' Pressing only recolours the button; the action waits for the release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown

        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN

    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp

        ' Release restores the colour and then runs the Click action, so each press and release
        ' pair fires the action once.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)

    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint

        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)

    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown

        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN

    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp

        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)

    End Sub
    ''' <summary>
    ''' Empty, so button B draws no caption; its Click handler is empty too.
    ''' </summary>
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown

        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN

    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp

        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)

    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint

        drawbutton(lang.keyrefs(9), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN

    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp

        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)

    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint

        drawbutton(lang.keyrefs(10), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)

    End Sub

#End Region

#Region "Frame Paint Events"

    ''' <summary>
    ''' Redraws the header into the shared bitmap and reassigns it, so the picture box shows the new
    ''' content.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap

    End Sub
    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        drawmenuframe(e.Graphics, True)

    End Sub

#End Region

#Region "Discrete Internal Event Handlers"

    ''' <summary>
    ''' Typing in a digit box clears that box and moves focus to the next one, in the fixed order
    ''' hour, minute, day, month, year, so digits can be keyed straight through. The last year box
    ''' instead writes the character itself and marks it handled, keeping focus there and holding
    ''' exactly one character.
    ''' </summary>
    Private Sub keypresshander(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _
    txtHour0.KeyPress, txtHour1.KeyPress, txtMin0.KeyPress, txtMin1.KeyPress, _
    txtYear0.KeyPress, txtYear1.KeyPress, txtMon0.KeyPress, txtMon1.KeyPress, _
    txtDay0.KeyPress, txtDay1.KeyPress

        If sender.Equals(txtHour0) Then

            txtHour0.Text = ""
            txtHour1.Focus()

        ElseIf sender.Equals(txtHour1) Then

            txtHour1.Text = ""
            txtMin0.Focus()

        ElseIf sender.Equals(txtMin0) Then

            txtMin0.Text = ""
            txtMin1.Focus()

        ElseIf sender.Equals(txtMin1) Then

            txtMin1.Text = ""
            txtDay0.Focus()

        ElseIf sender.Equals(txtDay0) Then

            txtDay0.Text = ""
            txtDay1.Focus()

        ElseIf sender.Equals(txtDay1) Then

            txtDay1.Text = ""
            txtMon0.Focus()

        ElseIf sender.Equals(txtMon0) Then

            txtMon0.Text = ""
            txtMon1.Focus()

        ElseIf sender.Equals(txtMon1) Then

            txtMon1.Text = ""
            txtYear0.Focus()

        ElseIf sender.Equals(txtYear0) Then

            txtYear0.Text = ""
            txtYear1.Focus()

        ElseIf sender.Equals(txtYear1) Then

            txtYear1.Text = e.KeyChar
            e.Handled = True

        End If

    End Sub
    ''' <summary>
    ''' Right and Left arrows step focus through the same ten-box order as typing. Focus stops at
    ''' the first and last boxes instead of wrapping.
    ''' </summary>
    Private Sub keyuphander(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _
    txtDay1.KeyUp, txtDay0.KeyUp, txtMon0.KeyUp, txtMon1.KeyUp, txtYear0.KeyUp, txtYear1.KeyUp, txtMin1.KeyUp, _
    txtMin0.KeyUp, txtHour0.KeyUp, txtHour1.KeyUp

        If e.KeyData = Keys.Right Then


            If sender.Equals(txtHour0) Then

                txtHour1.Focus()

            ElseIf sender.Equals(txtHour1) Then

                txtMin0.Focus()

            ElseIf sender.Equals(txtMin0) Then

                txtMin1.Focus()

            ElseIf sender.Equals(txtMin1) Then

                txtDay0.Focus()

            ElseIf sender.Equals(txtDay0) Then

                txtDay1.Focus()

            ElseIf sender.Equals(txtDay1) Then

                txtMon0.Focus()

            ElseIf sender.Equals(txtMon0) Then

                txtMon1.Focus()

            ElseIf sender.Equals(txtMon1) Then

                txtYear0.Focus()

            ElseIf sender.Equals(txtYear0) Then

                txtYear1.Focus()

            ElseIf sender.Equals(txtYear1) Then

                'NO MOVE

            End If

        ElseIf e.KeyData = Keys.Left Then

            If sender.Equals(txtHour0) Then

                'NO MOVE

            ElseIf sender.Equals(txtHour1) Then

                txtHour0.Focus()

            ElseIf sender.Equals(txtMin0) Then

                txtHour1.Focus()

            ElseIf sender.Equals(txtMin1) Then

                txtMin0.Focus()

            ElseIf sender.Equals(txtDay0) Then

                txtMin1.Focus()

            ElseIf sender.Equals(txtDay1) Then

                txtDay0.Focus()

            ElseIf sender.Equals(txtMon0) Then

                txtDay1.Focus()

            ElseIf sender.Equals(txtMon1) Then

                txtMon0.Focus()

            ElseIf sender.Equals(txtYear0) Then

                txtMon1.Focus()

            ElseIf sender.Equals(txtYear1) Then

                txtYear0.Focus()

            End If

        End If


    End Sub
    ''' <summary>
    ''' Marks Enter and any non-digit character as handled; only 0 to 9 pass unchanged.
    ''' </summary>
    Private Sub MenuSetupSystemTimeSet_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        Dim allowed As String = "0123456789"

        If e.KeyChar = ChrW(Keys.Enter) Then

            e.Handled = True

        ElseIf allowed.Contains(e.KeyChar) = False Then

            e.Handled = True

        End If

    End Sub

#End Region

    Public Declare Function SetSystemTime Lib "CoreDll.dll" (ByRef theDateTime As SYSTEMTIME) As Boolean

    ''' <summary>
    ''' Native clock setter from CoreDll. The structure is passed by reference because the API takes
    ''' a pointer to it.
    ''' </summary>
    Public Declare Function SetLocalTime Lib "CoreDll.dll" (ByRef theDateTime As SYSTEMTIME) As Boolean

    ''' <summary>
    ''' Field order and 16-bit field sizes mirror the native SYSTEMTIME layout, so reordering or
    ''' retyping a field breaks the native calls.
    ''' </summary>
    Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short

    End Structure

End Class
