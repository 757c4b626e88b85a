' Lists saved results in a scrolling window of at most maxnoofitemsshown rows, with the newest at
' the top, and offers soft buttons for back, up, down and an options menu that can export
' everything to USB and clear the store. Load opens the results database, fetches only the rows
' whose index falls in the last window, and points icursor at the newest index. After that,
' uppressed and downpressed move the selection, and at a window edge they drop one row and load
' one more record by index. icursor is the shared state that scrolling and the status label both
' depend on. Keys are routed through the soft-button mouse handlers, so a key press changes a
' button's colour and the key release runs its action.
Imports PRILATEC.globals
Imports PRILATEC.colourandconnect

Public Class MenuDataSaved
    ''' <summary>
    ''' Count of saved results, read once at load. When it is zero, the options button is neither
    ''' drawn nor acted on, and up/down do nothing.
    ''' </summary>
    Dim _noofsavedresults As Long
    ''' <summary>
    ''' Database index of the selected row. The top row holds the highest index, so moving up adds
    ''' one and moving down subtracts one.
    ''' </summary>
    Dim icursor As Long
    ''' <summary>
    ''' Default window size only; Load replaces it with 9, 10 or 11 depending on the measured font
    ''' height.
    ''' </summary>
    Dim maxnoofitemsshown As Byte = 10
    ''' <summary>
    ''' One parser object reused for every row, both at load and each time scrolling brings in a
    ''' single record.
    ''' </summary>
    Dim loadedresult As New classresult
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' When True, the next key release only resets this flag and runs no button action. Nothing in
    ''' this form sets it to True.
    ''' </summary>
    Public buttonheld As Boolean
    Const DBLQUOTE As String = """"
    Private Sub MenuDataSaved_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        ' This is the False form of the DB_Open call that Load makes with True, so it is paired
        ' with the database opened at load.
        DB_Open(False, "", "")
    End Sub
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'listview on left of display will hold the results
        Dim i As Long = 0

        Dim j As Long, k As Long, l As Integer
        Dim listvalues(8) As String
        Dim textline() As String
        Dim cursavedresult() As String
        Dim lvi As ListViewItem
        Dim lstring As String
        Dim tempsize As SizeF
        Dim g As Graphics = Me.CreateGraphics

        ' The same Graphics is used for layout and for the font measurement below, and it is
        ' disposed only after both.
        Call layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)

        ' The row count is chosen so the list fits the screen at the current font. A ten-digit
        ' string 24 pixels high gives 10 rows, a taller one gives 9, and a shorter one gives 11.
        tempsize = g.MeasureString("1234567890", stdfont)
        If tempsize.Height = 24 Then
            maxnoofitemsshown = 10
        ElseIf tempsize.Height > 24 Then
            maxnoofitemsshown = 9
        Else
            maxnoofitemsshown = 11
        End If
        g.Dispose()

        Me.BackColor = backgroundcolour

        ' The eight column widths add up to 472 pixels (60+62+60+50+60+50+50+80), which fits
        ' inside the 480-pixel list.
        listviewResults.Width = 480
        listviewResults.Left = 0
        listviewResults.Items.Clear()
        listviewResults.Columns.Clear()
        listviewResults.Columns.Add(lang.names(136), 60, HorizontalAlignment.Center)
        listviewResults.Columns.Add(lang.names(89), 62, HorizontalAlignment.Center)
        listviewResults.Columns.Add(lang.names(70), 60, HorizontalAlignment.Center)
        listviewResults.Columns.Add(lang.names(19), 50, HorizontalAlignment.Center)
        listviewResults.Columns.Add(lang.names(17), 60, HorizontalAlignment.Center)
        listviewResults.Columns.Add(lang.names(91), 50, HorizontalAlignment.Center)
        listviewResults.Columns.Add(lang.names(212), 50, HorizontalAlignment.Center)
        lstring = lang.names(135)
        ' Drops the last character of the name. This needs a non-empty string, because Substring
        ' with a length of -1 throws.
        lstring = lstring.Substring(0, lstring.Length - 1)
        listviewResults.Columns.Add(lstring, 80, HorizontalAlignment.Center)
        ' Column names are shared with labels elsewhere and may end in a colon, which is stripped
        ' for headers.
        For i = 0 To listviewResults.Columns.Count - 1
            listviewResults.Columns.Item(CInt(i)).Text = listviewResults.Columns.Item(CInt(i)).Text.Replace(":", "")
        Next

        _noofsavedresults = result.noofsavedresults(False)
        ' The window covers indexes j to k, the newest records. For example, 25 results with 10
        ' rows give k=24 and j=15, while 5 results give j=0 and k=4 so all of them are shown.
        k = _noofsavedresults - 1
        If _noofsavedresults <= maxnoofitemsshown Then
            j = 0
        Else
            j = k - maxnoofitemsshown + 1
        End If
        ' The selection starts on the newest record, which becomes the top row.
        icursor = k

        'then open the database
        Call DB_Open(True, "\SDMemory\PRILATEC\Databases\results.sdf", "<database-password>")

        ' lstring is reused here to receive the query text, and only rows whose index is between j
        ' and k are fetched.
        l = Get_Text_GenericMulti(result.output(classresult.outputmodes.columnsonly, False), "results", "i>=" + j.ToString + " and i<=" + k.ToString, lstring)

        ' Records are separated by Chr(4) and fields by Chr(9). The last piece after the split is
        ' skipped by the loop below.
        cursavedresult = lstring.Split(Chr(4))
        i = 0
        Do While i < cursavedresult.Length - 1
            ' Reads the records from the second-to-last piece back to the first, so the highest
            ' index is added first and lands at the top, matching how icursor moves.
            textline = cursavedresult((cursavedresult.Length - 2 - i)).Split(Chr(9))
            loadedresult.fromstring(textline)
            loadedresult.tostringarray(listvalues)
            lvi = New ListViewItem(listvalues)
            listviewResults.Items.Add(lvi)
            i += 1
        Loop

        If listviewResults.Items.Count > 0 Then
            ' Up/down find the current row by its Selected flag, so one row must be selected
            ' before they run.
            listviewResults.Items.Item(0).Selected = True
        End If

        updatelabStatus()

        picExporting.BackColor = backgroundcolour
        picExporting.Visible = False

        Call setuptext(True)

        ' Calls the tick once directly so the header is drawn before the timer's first interval.
        Call timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True


    End Sub

    Sub setuptext(Optional ByVal init As Boolean = False)
        labTitle.Font = stdfont
        labTitle.Text = lang.names(13)

        listviewResults.Font = stdsmallfontnotbold
        labStatus.Font = stdsmallfontnotbold
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        ' A synthetic left-click at 0,0 lets keys reuse the mouse handlers, which ignore the
        ' coordinates.
        Dim arg As MouseEventArgs = New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            ' Handled is left unset for the back keys, so the form still sees them as well.
            Case Keys.F1, Keys.Escape
                ' A Button - Back
                picboxSoftA_MouseDown(sender, arg)
            Case Keys.F2, Keys.Up
                ' B Button - Up
                e.Handled = True
                picboxSoftB_MouseDown(sender, arg)
            Case Keys.F3, Keys.Down
                ' C Button - Down
                e.Handled = True
                picboxSoftC_MouseDown(sender, arg)
            Case Keys.F4, Keys.Enter
                ' D Button - Options
                e.Handled = True
                picboxSoftD_MouseDown(sender, arg)

            ' Navigation keys that have no action are marked handled, so the list view does not
            ' move its own selection out of step with icursor.
            Case Keys.Right, Keys.Left, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                e.Handled = True
            Case Else
                Exit Sub
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim arg As MouseEventArgs = New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        ' The release normally completes the action. When buttonheld is set, one release is
        ' swallowed instead.
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    ' A Button - Back
                    picboxSoftA_MouseUp(sender, arg)
                Case Keys.F2, Keys.Up
                    ' B Button - Up
                    e.Handled = True
                    picboxSoftB_MouseUp(sender, arg)
                Case Keys.F3, Keys.Down
                    ' C Button - Down
                    e.Handled = True
                    picboxSoftC_MouseUp(sender, arg)
                Case Keys.F4, Keys.Enter
                    ' D Button - Options
                    e.Handled = True
                    picboxSoftD_MouseUp(sender, arg)

                Case Keys.Right, Keys.Left, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                    e.Handled = True
                Case Else
                    Exit Sub
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Setting DialogResult closes the form when it is shown modally.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        uppressed()
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        downpressed()
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' With no results there is nothing to export or clear, so the options menu is not opened.
        If _noofsavedresults > 0 Then optionslist()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        ' The label is drawn only when results exist, so the button appears blank otherwise.
        If _noofsavedresults > 0 Then drawbutton(lang.keyrefs(34), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        'every second
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

    Private Sub uppressed()
        ' Static flag that blocks a second call while one is still running, such as when key
        ' repeat arrives during a database load.
        Static busy As Boolean = False

        If busy = False Then
            busy = True

            'selects previous result to the one currently selected
            If _noofsavedresults > 0 Then

                Dim i As Byte = 0
                Dim cursavedresult(8) As String
                Dim lvi As ListViewItem

                ' Stops at the selected row. If no row is selected, the search ends on the last
                ' row. A Byte index is enough because the window holds at most 11 rows.
                Do Until (listviewResults.Items.Item(i).Selected Or i >= listviewResults.Items.Count - 1)
                    i += 1
                Loop
                ' If the selection is not on the top row, it only moves within the window. Moving
                ' up means one index newer.
                If i > 0 Then
                    listviewResults.Items.Item(i - 1).Selected = True
                    listviewResults.Items.Item(i).Selected = False
                    icursor += 1
                Else
                    'we need to scroll one up
                    If icursor < _noofsavedresults - 1 Then
                        icursor += 1
                        ' This branch only runs when newer records exist above the window, which
                        ' implies there are more results than rows, so the list is full and its
                        ' last slot exists. The bottom row is dropped and the next newer record is
                        ' loaded by index at the top.
                        listviewResults.Items.Item(0).Selected = False
                        listviewResults.Items.RemoveAt(maxnoofitemsshown - 1)
                        loadedresult.loadfromdatabase(icursor, True)
                        loadedresult.tostringarray(cursavedresult)
                        lvi = New ListViewItem(cursavedresult)
                        listviewResults.Items.Insert(0, lvi)
                        listviewResults.Items.Item(0).Selected = True
                    End If
                End If
                updatelabStatus()
            End If
            busy = False

        End If
    End Sub

    Private Sub downpressed()
        Static busy As Boolean = False
        If busy = False Then
            busy = True

            'selects next result
            If _noofsavedresults > 0 Then

                Dim i As Byte = 0
                Dim cursavedresult(8) As String
                Dim lvi As ListViewItem

                ' Same search as in uppressed.
                Do Until (listviewResults.Items.Item(i).Selected Or i >= listviewResults.Items.Count - 1)
                    i += 1
                Loop

                ' If the selection is not on the bottom row, it moves down within the window,
                ' which means one index older.
                If i < listviewResults.Items.Count - 1 Then
                    listviewResults.Items.Item(i).Selected = False
                    listviewResults.Items.Item(i + 1).Selected = True
                    icursor -= 1
                Else
                    'we need to scroll one down
                    If icursor > 0 Then
                        icursor -= 1
                        listviewResults.Items.Item(i).Selected = False
                        ' At the bottom edge with older records left, the top row is dropped and
                        ' record icursor is loaded and appended. The new last row sits at
                        ' maxnoofitemsshown-1 because the list was full.
                        listviewResults.Items.RemoveAt(0)
                        loadedresult.loadfromdatabase(icursor, True)
                        loadedresult.tostringarray(cursavedresult)
                        lvi = New ListViewItem(cursavedresult)
                        listviewResults.Items.Add(lvi)
                        listviewResults.Items.Item(maxnoofitemsshown - 1).Selected = True
                    End If
                End If
                updatelabStatus()
            End If
            busy = False
        End If
    End Sub
    Private Sub updatelabStatus()
        If _noofsavedresults > 0 Then
            ' The format text receives a one-based position and the total. For example, with
            ' icursor 24 and 25 results it gets 25 and 25.
            labStatus.Text = lang.dialogs(202) + String.Format(lang.dialogs(206), icursor + 1, _noofsavedresults)
        Else
            labStatus.Text = lang.dialogs(202) + lang.dialogs(203)
        End If
        ' Refresh paints the label right away instead of waiting for the message loop, which
        ' matters during repeated key scrolling.
        labStatus.Refresh()
    End Sub

    Private Sub optionslist()
        Dim message As String
        Dim options() As String = {lang.names(232), lang.names(233)}
        Dim selection As Integer = 0     'which row is selected
        Dim selectagain As Boolean = False
        Dim exporting As Boolean = False

        ' selection is filled in with the chosen row, and alist.action tells whether a row was
        ' picked or the list was left.
        Call alist.autolistfromarray(selection, lang.names(13), options, False)

        Select Case alist.action
            Case classalist.actionresult.selected
                Select Case selection
                    Case 0 'export all to usb
                        ' The export is given the wait picture boxes so it can show progress. The
                        ' follow-up prompt runs only if the export reports success.
                        If result.exporttousb(picExporting, "", result.noofsavedresults(False), PictureBoxWait) Then
                            syslog.add(classsyslog.types.actionsonly, "Saved results exported to USB.")

                            ' Answering this prompt with 4 after a successful export leads on to
                            ' clearing all results, through the same path as the clear option.
                            If msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(250, 1), lang.keyrefs(1) + ",," + lang.keyrefs(18) + "," + lang.keyrefs(19), 4, False, False, False, False, False) = 4 Then
                                selectagain = True
                            End If
                        End If
                    Case Else 'clear all
                        message = lang.dialogs(37) + lang.dialogs(38)
                        ' Clear-all confirmation. Only a return value of 4 goes ahead with the
                        ' clear.
                        If msgpopup.showdialog(lang.dialogs(9), message, lang.keyrefs(1) + ",," + lang.keyrefs(18) + "," + lang.keyrefs(19), 3, False, False, False, False, False) = 4 Then
                            selectagain = True
                        End If
                End Select

                ' Empties the store, logs the action, clears the list and closes the form, because
                ' the window, icursor and the count no longer match the data.
                If selectagain = True Then 'true if selection has been made causing data to be changed
                    'something has changed so clear everything before selecting again location
                    result.clearall()
                    syslog.add(classsyslog.types.actionsonly, "Saved results cleared.")
                    listviewResults.Items.Clear()
                    DialogResult = Windows.Forms.DialogResult.OK
                End If

        End Select

    End Sub
    ''' <summary>
    ''' Draws a progress panel: the wait image on the left, then from x=69 a cleared area with a
    ''' title and a counter line, inside a one-pixel border.
    ''' </summary>
    Private Sub drawprogress(ByRef picprogress As PictureBox, ByVal current As Long, ByVal total As Long)
        Dim g As Graphics = picprogress.CreateGraphics

        g.DrawImage(PictureBoxWait.Image, -4, 0)

        ' Clears everything to the right of x=69 so new text does not overlap the previous
        ' counter.
        g.FillRectangle(New SolidBrush(backgroundcolour), 69, 0, picprogress.Width - 69, picprogress.Height)
        g.DrawRectangle(stdpen, 0, 0, picprogress.Width - 1, picprogress.Height - 1)

        g.DrawString(lang.names(120), stdfont, New SolidBrush(Color.Black), 70, 10)
        ' A current value of -1 or less shows a fixed message. Otherwise a one-based count is
        ' shown, so current 0 of 12 displays as 1 and 12.
        If current > -1 Then
            g.DrawString(lang.names(231) + (current + 1).ToString + lang.names(88) + total.ToString, stdsmallfont, New SolidBrush(Color.Black), 70, 40)
        Else
            g.DrawString(lang.names(130), stdsmallfont, New SolidBrush(Color.Black), 70, 40)
        End If

    End Sub

End Class
