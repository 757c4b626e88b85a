' Shows the system log as a window of 9 to 11 rows over a filtered, ordered database table. From
' it the user can scroll, change the filter and order, open one event, or export every matching
' event to a CSV file on a single USB disk. populateeventslist builds the window by walking row
' ids with repeated min(i)/max(i) queries. uppressed and downpressed then slide the window one row
' at a time, reading only the row that enters. These routines share _noofevents (the total number
' of matches), icursor (the absolute position of the selection) and each row's Tag, which holds
' its database id; keys and soft buttons all end in the same MouseUp handlers.
Imports System.Drawing.Drawing2D
Imports PRILATEC.colourandconnect
Imports System.IO


Public Class MenuDataSyslog

    ''' <summary>
    ''' Used by exporttousb to double any embedded quote inside quoted CSV fields.
    ''' </summary>
    Const DBLQUOTE As String = """"
    ''' <summary>
    ''' Number of log rows matching the current filter. It is refreshed by populateeventslist and
    ''' exporttousb, stops downward sliding at the last match, and decides whether the options
    ''' dialog allows export and viewing.
    ''' </summary>
    Private _noofevents As Long

    Private istart As Long
    Private iend As Long
    ''' <summary>
    ''' Zero-based position of the selected row among all matching rows, not within the visible
    ''' list. It is reset to 0 on each fill and shown as icursor+1 in the status line.
    ''' </summary>
    Private icursor As Long

    ''' <summary>
    ''' Visible row limit. Load overwrites it from the measured font height before the first fill,
    ''' and both scroll routines use it minus one as the index of the bottom row.
    ''' </summary>
    Private maxnoofeventsshown As Byte = 10


    Private loadedevent As New classsyslog

    ''' <summary>
    ''' One header image, reused and redrawn in place on every timer tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Snapshot of the config record taken before the options dialog and compared afterwards to
    ''' decide whether to refill the list and save.
    ''' </summary>
    Private backuprecord As New classconfig.classrecord
    ''' <summary>
    ''' When other code sets this flag, the next KeyUp only clears it and runs no soft-key action.
    ''' </summary>
    Public buttonheld As Boolean


    ''' <summary>
    ''' Fills the window from the start of the filtered log. Each pass asks for the smallest id at
    ''' or above the cursor (oldest first) or the largest at or below it (newest first), fetches
    ''' that row, then steps the cursor one past it, so ids excluded by the filter are never read.
    ''' Example, oldest first with matching ids 3, 7, 12: cursor -1 finds 3, cursor 4 finds 7,
    ''' cursor 8 finds 12.
    ''' </summary>
    Private Sub populateeventslist()
        Dim ievents As Long = 0
        Dim startfrom As Long = 0
        Dim result As String = ""
        Dim filterstr As String = ""
        '
        Dim selected As Boolean

        selected = False
        ievents = 0
        icursor = 0



        ' The count bounds the loop below, so the min/max queries are never asked for a match
        ' beyond the last one.
        _noofevents = syslog.count(config.record.syslogfilter, False)
        '


        DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<syslog-db-password>")


        listviewEvents.Items.Clear()

        ' Seeds the walk below every id for ascending order and above every id for descending
        ' order, so the first query returns the first match in that order.
        If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
            startfrom = -1
        Else
            startfrom = Long.MaxValue
        End If

        ' Stops at whichever is smaller, the match count or the row limit; with no matches the
        ' loop never runs.
        While (ievents < _noofevents) And (ievents < maxnoofeventsshown)


            If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                filterstr = "(" + syslog.wheretext(config.record.syslogfilter) + ") and i >= " + startfrom.ToString
                ' The min(i)/max(i) result comes back as text and is converted to the id of the
                ' next matching row.
                Get_Text_Generic("min(i)", "syslog", filterstr, result)
            Else
                filterstr = "(" + syslog.wheretext(config.record.syslogfilter) + ") and i <= " + startfrom.ToString
                Get_Text_Generic("max(i)", "syslog", filterstr, result)
            End If
            startfrom = Convert.ToInt64(result)
            'need to get event startfrom here...
            Get_Text_Generic("datestr,timestr,type,username,text", "syslog", "i=" + startfrom.ToString, result)

            ' The row returns as tab-separated fields in the requested order: date, time, type,
            ' user, text. The array becomes the five list columns directly.
            Dim splitresult() As String = result.Split(CChar(vbTab))

            Dim typeint As Integer

            typeint = Convert.ToInt16(splitresult(2))
            ' Type codes 5 and 6 are shown as type 0, and 7 and 8 are shifted down to 5 and 6
            ' before their text is looked up; for example, a stored 8 displays as type 6. Both
            ' scroll routines and the export repeat the same mapping.
            If typeint = 5 Or typeint = 6 Then
                typeint = 0
            ElseIf typeint = 7 Or typeint = 8 Then
                typeint = typeint - 2
            End If
            splitresult(0) = config.datetime.datestrformat(splitresult(0))
            splitresult(2) = syslog.typetext(typeint, True)

            Dim _listviewItem As New ListViewItem(splitresult)
            ' Keeps the row's database id so the scroll routines can read it from the edge row and
            ' search for the neighbouring match.
            _listviewItem.Tag = startfrom

            listviewEvents.Items.Add(_listviewItem)
            ievents = ievents + 1

            If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then

                startfrom = startfrom + 1
            Else
                startfrom = startfrom - 1
            End If

        End While

        ' The list now holds everything it shows, so the connection is closed until the next slide
        ' or export.
        DB_Open(False, "", "")

        ' With no matches the list stays empty and nothing is selected, so selecteditem must not
        ' be called.
        If listviewEvents.Items.Count > 0 Then
            listviewEvents.Items(0).Selected = True
        End If

        updatelabStatus()

    End Sub

    Private Sub MenuDataSyslog_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        ' Stops header redraws before the form goes away and closes the database connection.
        timerUpdateHeader.Enabled = False
        DB_Open(False, "", "")
    End Sub

    ''' <summary>
    ''' The order matters here: layout and font measurement, then columns, then the first fill, then
    ''' text and header.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Long = 0

        Dim g As Graphics = Me.CreateGraphics
        Dim fontsize As System.Drawing.SizeF
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        ' The height of a digit string in the standard font picks the row limit: exactly 24 gives
        ' 10 rows, taller gives 9, shorter gives 11.
        fontsize = g.MeasureString("1234567890", stdfont)

        If fontsize.Height = 24 Then
            maxnoofeventsshown = 10
        ElseIf fontsize.Height > 24 Then
            maxnoofeventsshown = 9
        Else
            maxnoofeventsshown = 11
        End If
        g.Dispose()

        Me.BackColor = backgroundcolour

        listviewEvents.Items.Clear()
        listviewEvents.Columns.Clear()

        ' Header names are trimmed of ASCII and full-width colons at their ends, and the loop
        ' below also removes ASCII colons anywhere in the text. The five widths total 472 pixels.
        listviewEvents.Columns.Add(lang.names(136).Trim(CChar(":"), CChar("：")), 60, HorizontalAlignment.Center)
        listviewEvents.Columns.Add(lang.names(89).Trim(CChar(":"), CChar("：")), 62, HorizontalAlignment.Center)
        listviewEvents.Columns.Add(lang.names(199), 60, HorizontalAlignment.Center)
        listviewEvents.Columns.Add(lang.names(200), 80, HorizontalAlignment.Center)
        listviewEvents.Columns.Add(lang.names(201), 210, HorizontalAlignment.Left)

        For i = 0 To listviewEvents.Columns.Count - 1
            listviewEvents.Columns(CInt(i)).Text = listviewEvents.Columns(CInt(i)).Text.Replace(":", "")
        Next

        ' Must come after the row limit is chosen above, because the fill and both scroll routines
        ' index rows by it.
        populateeventslist()

        setuptext(True)

        timerUpdateHeader_Tick(sender, e) 'run once to get message displayed immediately
        timerUpdateHeader.Enabled = True


        ' The export progress box stays hidden until exporttousb shows it.
        picExporting.BackColor = backgroundcolour
        picExporting.Visible = False


    End Sub


    ''' <summary>
    ''' Applies the shared fonts and the localized title. The argument does not change what is set.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)

        'creates the text on screen based on a measurement

        labTitle.Font = stdfont
        labTitle.Text = lang.names(196)

        listviewEvents.Font = stdsmallfontnotbold

        labStatus.Font = stdsmallfontnotbold

    End Sub

    ''' <summary>
    ''' Maps hardware keys onto the soft buttons: F1/Escape to A, F2/Up to B (move up), F3/Down to C
    ''' (move down), F4/Enter to D (options). KeyDown only shows the pressed colour through a
    ''' synthetic left-button event; the action runs from KeyUp. Other navigation keys are marked
    ''' handled and do nothing.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim _mea As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, _mea)
            Case Keys.F2, Keys.Up
                e.Handled = True
                picboxSoftB_MouseDown(sender, _mea)
            Case Keys.F3, Keys.Down
                e.Handled = True
                picboxSoftC_MouseDown(sender, _mea)
            Case Keys.F4, Keys.Enter
                e.Handled = True
                picboxSoftD_MouseDown(sender, _mea)
            Case Keys.Left, Keys.Right, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                'NOTHING FOR NOW(OR FOR EVER)
                e.Handled = True
            Case Else '' no routine assigned to this key
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' Completes a key press by calling the matching MouseUp handler, which restores the colour and
    ''' runs the click action. While buttonheld is set, one release is swallowed and the flag is
    ''' cleared, so no action runs for it.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim _mea As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        If Not buttonheld Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, _mea)
                Case Keys.F2, Keys.Up
                    e.Handled = True
                    picboxSoftB_MouseUp(sender, _mea)
                Case Keys.F3, Keys.Down
                    e.Handled = True
                    picboxSoftC_MouseUp(sender, _mea)
                Case Keys.F4, Keys.Enter
                    e.Handled = True
                    picboxSoftD_MouseUp(sender, _mea)
                Case Keys.Left, Keys.Right, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.End
                    'NOTHING FOR NOW(OR FOR EVER)
                    e.Handled = True
                Case Else '' no routine assigned to this key
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Setting DialogResult ends the form when it is shown modally.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        uppressed()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        downpressed()
    End Sub

    ''' <summary>
    ''' Opens the options dialog, then applies what it returns in this order: filter and order,
    ''' export request, view request.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim filterx As Integer

        ' Config keeps filter flags in bits 0–3 and 6–7, while the dialog takes a 6-bit value with
        ' bits 6–7 moved down to bits 4–5. Example: &H45 becomes &H05 Or (&H40>>2 = &H10) = &H15.
        filterx = CInt((config.record.syslogfilter And &HF) Or ((config.record.syslogfilter And &HC0) >> 2))

        ' Export and view are offered only when at least one event matches.
        MenuDataSyslogOptions.allowexport = (_noofevents > 0)
        MenuDataSyslogOptions.allowviewevent = (_noofevents > 0)
        MenuDataSyslogOptions.filter = filterx
        MenuDataSyslogOptions.order = CByte(config.record.syslogorder)

        ' The snapshot is taken before the dialog, so any change it makes to filter or order shows
        ' up as a difference below.
        config.record.copycontents(backuprecord)
        MenuDataSyslogOptions.ShowDialog()


        ' Reverses the packing above: &H15 becomes &H05 Or (&H10<<2 = &H40) = &H45. Bits 4–5 of
        ' the stored filter are not passed to the dialog and come back cleared.
        config.record.syslogfilter = CInt((MenuDataSyslogOptions.filter And &HF) Or ((MenuDataSyslogOptions.filter And &H30) << 2))
        config.record.syslogorder = CByte(MenuDataSyslogOptions.order)

        ' The list is refilled and saved only when the record changed, so closing the dialog
        ' without changes keeps the current scroll position.
        If backuprecord.different(config.record) Then
            populateeventslist()
            config.record.save()
        End If

        ' Export runs after any refill and recounts the matches itself.
        If MenuDataSyslogOptions.exporttousb Then
            exporttousb(picExporting)
        End If

        If MenuDataSyslogOptions.viewevent AndAlso listviewEvents.Items.Count > 0 Then

            Dim selectedindex As Integer

            ' The displayed texts are passed on, so the event view receives the formatted date and
            ' the mapped type text rather than the stored values.
            selectedindex = selecteditem()

            MenuDataSyslogEvent.eventdate = listviewEvents.Items(selectedindex).SubItems(0).Text
            MenuDataSyslogEvent.eventtime = listviewEvents.Items(selectedindex).SubItems(1).Text
            MenuDataSyslogEvent.eventtype = listviewEvents.Items(selectedindex).SubItems(2).Text
            MenuDataSyslogEvent.eventuser = listviewEvents.Items(selectedindex).SubItems(3).Text
            MenuDataSyslogEvent.eventtext = listviewEvents.Items(selectedindex).SubItems(4).Text

            MenuDataSyslogEvent.ShowDialog()

        End If

    End Sub

    ''' <summary>
    ''' MouseDown only changes the colour, and the paired MouseUp runs the action; the key handlers
    ''' rely on this split.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' The button label comes from the localized key table. B, C and D differ only in table
        ' entry and colour.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(34), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header into the same bitmap and reassigns it. Load calls this once directly
    ''' before enabling the timer.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Clears to the form colour before the menu frame is drawn over it.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub


    ''' <summary>
    ''' Moves the selection one row up. Inside the window it only moves the highlight. On the top
    ''' row, when earlier matches exist (icursor &gt; 0), it drops the bottom row and inserts the
    ''' previous match at the top, so the window slides by one and only one row is read.
    ''' </summary>
    Private Sub uppressed()
        ' A Static local keeps its value between calls, so a call that arrives while one is still
        ' running returns without acting.
        Static busy As Boolean = False
        Dim iindex As Long = 0
        Dim iretrieved As Long = 0
        Dim filterstr As String = ""
        Dim result As String = ""

        If busy = False Then
            busy = True
            If _noofevents > 0 Then
                'find out which lineitem is highlighted
                iindex = selecteditem()

                ' A non-zero index means the row above is already on screen, so no query is
                ' needed.
                If iindex > 0 Then
                    listviewEvents.Items(CInt(iindex - 1)).Selected = True
                    listviewEvents.Items(CInt(iindex)).Selected = False
                    icursor = icursor - 1
                Else
                    If icursor > 0 Then
                        icursor = icursor - 1
                        listviewEvents.Items(0).Selected = False
                        ' The index maxnoofeventsshown-1 is the bottom row. icursor can exceed 0
                        ' on the top row only after a downward slide, and that only happens when
                        ' the window is full.
                        listviewEvents.Items.RemoveAt(maxnoofeventsshown - 1)

                        ' The top row's id is the anchor. Ascending order needs the largest id
                        ' below it, descending order the smallest id above it; for example, top id
                        ' 12 ascending finds max(i) < 12.
                        iretrieved = CLng(listviewEvents.Items(0).Tag)
                        DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<syslog-db-password>")
                        If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                            filterstr = "(" + syslog.wheretext(config.record.syslogfilter) + ") and i < " + iretrieved.ToString
                            Get_Text_Generic("max(i)", "syslog", filterstr, result)
                        Else
                            filterstr = "(" + syslog.wheretext(config.record.syslogfilter) + ") and i > " + iretrieved.ToString
                            Get_Text_Generic("min(i)", "syslog", filterstr, result)
                        End If
                        iretrieved = Convert.ToInt64(result)
                        'need to get event startfrom here...
                        Get_Text_Generic("datestr,timestr,type,username,text", "syslog", "i=" + iretrieved.ToString, result)


                        Dim splitresult() As String = result.Split(CChar(vbTab))
                        Dim typeint As Integer

                        typeint = Convert.ToInt16(splitresult(2))
                        If typeint = 5 Or typeint = 6 Then
                            typeint = 0
                        ElseIf typeint = 7 Or typeint = 8 Then
                            typeint = typeint - 2
                        End If
                        splitresult(0) = config.datetime.datestrformat(splitresult(0))
                        splitresult(2) = syslog.typetext(typeint, True)


                        Dim _listviewItem As New ListViewItem(splitresult)
                        _listviewItem.Tag = iretrieved
                        ' The new row goes in at index 0 and takes the selection, so the highlight
                        ' stays on the top row.
                        listviewEvents.Items.Insert(0, _listviewItem)
                        listviewEvents.Items(0).Selected = True


                    Else
                        'do nothing or small beep
                    End If
                End If
                updatelabStatus()
            End If

            busy = False
        End If

    End Sub

    ''' <summary>
    ''' Moves the selection one row down, mirroring uppressed. Inside the window it moves the
    ''' highlight. On the bottom row, while icursor is before the last match, it drops the top row
    ''' and appends the next match at the bottom.
    ''' </summary>
    Private Sub downpressed()
        ' A separate Static guard from uppressed's, with the same effect: a call during a running
        ' one does nothing.
        Static busy As Boolean = False
        Dim iindex As Long = 0
        Dim iretrieved As Long = 0
        Dim filterstr As String = ""
        Dim result As String = ""

        If busy = False Then
            busy = True
            If _noofevents > 0 Then

                'find out which lineitem is highlighted
                iindex = selecteditem()

                If iindex < listviewEvents.Items.Count - 1 Then
                    listviewEvents.Items(CInt(iindex)).Selected = False
                    listviewEvents.Items(CInt(iindex + 1)).Selected = True
                    icursor = icursor + 1
                Else
                    ' When icursor equals _noofevents-1 the last match is already selected, so
                    ' nothing more is fetched.
                    If icursor < _noofevents - 1 Then
                        icursor = icursor + 1
                        listviewEvents.Items(CInt(iindex)).Selected = False
                        listviewEvents.Items.RemoveAt(0)
                        'add one at the end
                        iretrieved = CLng(listviewEvents.Items(listviewEvents.Items.Count - 1).Tag)
                        ' Steps one past the bottom row's id, then searches at or beyond that
                        ' value, as populateeventslist does. Example: bottom id 12 ascending gives
                        ' 13, then min(i) >= 13.
                        If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                            iretrieved = iretrieved + 1
                        Else
                            iretrieved = iretrieved - 1
                        End If

                        DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<syslog-db-password>")
                        If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                            filterstr = "(" + syslog.wheretext(config.record.syslogfilter) + ") and i >= " + iretrieved.ToString
                            Get_Text_Generic("min(i)", "syslog", filterstr, result)
                        Else
                            filterstr = "(" + syslog.wheretext(config.record.syslogfilter) + ") and i <= " + iretrieved.ToString
                            Get_Text_Generic("max(i)", "syslog", filterstr, result)
                        End If
                        iretrieved = Convert.ToInt64(result)
                        'need to get event startfrom here...
                        Get_Text_Generic("datestr,timestr,type,username,text", "syslog", "i=" + iretrieved.ToString, result)


                        Dim splitresult() As String = result.Split(CChar(vbTab))
                        Dim typeint As Integer

                        typeint = Convert.ToInt16(splitresult(2))
                        If typeint = 5 Or typeint = 6 Then
                            typeint = 0
                        ElseIf typeint = 7 Or typeint = 8 Then
                            typeint = typeint - 2
                        End If
                        splitresult(0) = config.datetime.datestrformat(splitresult(0))
                        splitresult(2) = syslog.typetext(typeint, True)

                        Dim _listviewItem As New ListViewItem(splitresult)
                        _listviewItem.Tag = iretrieved
                        listviewEvents.Items.Add(_listviewItem)
                        ' After one removal and one append the count is back at the row limit, so
                        ' this index is the new bottom row.
                        listviewEvents.Items(maxnoofeventsshown - 1).Selected = True


                    Else
                        'do nothing or small beep
                    End If


                End If
                updatelabStatus()

            End If

            busy = False
        End If
    End Sub


    ''' <summary>
    ''' Builds the status line from a prefix text plus a position-of-total text formatted from
    ''' icursor+1 and _noofevents, or the prefix plus a no-events text when nothing matches. Refresh
    ''' repaints it immediately instead of waiting for the next paint.
    ''' </summary>
    Private Sub updatelabStatus()



        If _noofevents > 0 Then
            labStatus.Text = lang.dialogs(204) _
                & String.Format(lang.dialogs(206).ToString, icursor + 1, _noofevents)

        Else
            labStatus.Text = lang.dialogs(204) + lang.dialogs(205)
        End If
        labStatus.Refresh()
    End Sub


    ''' <summary>
    ''' Returns the index of the first selected row found by a linear scan, or the last index if no
    ''' row is selected. The list must not be empty, because row 0 is read even when the bound check
    ''' fails; callers check the event or item count first.
    ''' </summary>
    Private Function selecteditem() As Integer
        Dim index As Integer = 0

        While (Not listviewEvents.Items(index).Selected) And (index < listviewEvents.Items.Count - 1)
            index = index + 1
        End While

        Return index
    End Function

    ''' <summary>
    ''' Writes every matching event, in the current order, to systemlog.csv in a new timestamped
    ''' folder on the single inserted USB disk, updating the progress box for each row. Returns True
    ''' only when one disk was found and no file error was flagged. No disk, several disks, or a
    ''' file error shows a message and returns False.
    ''' </summary>
    Private Function exporttousb(ByRef picprogress As PictureBox) As Boolean
        '
        '
        Dim dirUsb As DirectoryInfo
        Dim ifileerror As Boolean = False
        Dim iretrieved As Long = 0
        Dim result As String = ""
        Dim filterstr As String = ""
        Dim writeline As String
        Dim success As Boolean = False

        Dim swFile As StreamWriter = Nothing
        Dim usbname As String = ""
        Dim iindex As Long = 0
        Dim itype As Integer = 0

        picprogress.Visible = True

        ' A current value of -1 shows the plain message without a row counter.
        updateprogress(picprogress, -1, _noofevents)

        ' Exactly one USB disk is required. No disk and several disks each get their own message
        ' below.
        If usbdisk.noofusbdisks(True) = 1 Then
            If usbdisk.singleusbdiskname(usbname) Then
                ' The path is disk\serial number\Exported System Logs\yyMMdd_HHmmss, so every
                ' export gets a new folder named from the current time to the second.
                dirUsb = New DirectoryInfo(usbname + "\" + instrument.serialno + "\Exported System Logs\" + Now.ToString("yyMMdd_HHmmss"))
                If Not dirUsb.Exists Then
                    Try
                        dirUsb.Create()
                    Catch ex As Exception
                        success = False
                    End Try
                End If

                'needs to save the file in the directory
                'read the results from the sd-card at a time to avoid any problems there

                _noofevents = syslog.count(config.record.syslogfilter, False)


                ' The match count has just been refreshed, and it also becomes the total the form
                ' shows afterwards.
                DB_Open(True, "\SDMemory\PRILATEC\Databases\syslog.sdf", "<syslog-db-password>")

                Try
                    swFile = New StreamWriter(dirUsb.FullName + "\" + "systemlog.csv")
                Catch ex As Exception
                    ifileerror = True
                End Try


                If Not ifileerror Then
                    If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                        ' Uses the same seeding as populateeventslist, so the first query returns
                        ' the first match in the chosen order.
                        iretrieved = -1
                    Else
                        iretrieved = Long.MaxValue
                    End If
                    Try
                        swFile.WriteLine("Index,Date,Time,Type,Username,Text")
                    Catch ex As Exception
                        ifileerror = True
                    End Try
                End If

                ' Stops after the recounted number of matches or at the first write error. Unlike
                ' the on-screen list, there is no row limit.
                While (iindex < _noofevents) And (Not ifileerror)
                    updateprogress(picprogress, iindex, _noofevents)

                    If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                        filterstr = "(" + syslog.wheretext(config.record.syslogfilter) + ") and i >= " + iretrieved.ToString
                        Get_Text_Generic("min(i)", "syslog", filterstr, result)
                    Else
                        filterstr = "(" + syslog.wheretext(config.record.syslogfilter) + ") and i <= " + iretrieved.ToString
                        Get_Text_Generic("max(i)", "syslog", filterstr, result)
                    End If
                    iretrieved = Convert.ToInt64(result)
                    'need to get event startfrom here...
                    Get_Text_Generic("datestr,timestr,type,username,text", "syslog", "i=" + iretrieved.ToString, result)

                    Dim splitresult() As String = result.Split(CChar(vbTab))

                    itype = Convert.ToInt16(splitresult(2))
                    If itype = 5 Or itype = 6 Then
                        itype = 0
                    ElseIf itype = 7 Or itype = 8 Then
                        itype = itype - 2
                    End If
                    splitresult(2) = syslog.typetext(itype, True)

                    ' The Index column is a 1-based export sequence, not the database id. Date and
                    ' time are written unquoted as stored, without datestrformat. Type, user and
                    ' text are quoted with embedded quotes doubled, so He said "hi" becomes "He
                    ' said ""hi""".
                    writeline = (iindex + 1).ToString + "," + splitresult(0) + "," + splitresult(1) + ",""" + splitresult(2) + """,""" + splitresult(3).Replace(DBLQUOTE, DBLQUOTE + DBLQUOTE) + """,""" + splitresult(4).Replace(DBLQUOTE, DBLQUOTE + DBLQUOTE) + """"

                    Try
                        swFile.WriteLine(writeline)
                    Catch ex As Exception
                        ifileerror = True
                    End Try

                    iindex = iindex + 1


                    If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                        iretrieved = iretrieved + 1
                    Else
                        iretrieved = iretrieved - 1
                    End If

                End While
                ' The database is closed first. Closing the file and adding the log entry that
                ' records the export share one Try, so an exception from either marks a file
                ' error.
                DB_Open(False, "", "")
                Try
                    swFile.Close()
                    syslog.add(classsyslog.types.usbdiskinserted, "System Log exported to USB.")
                Catch ex As Exception
                    ifileerror = True
                End Try
                ' Set to True here without a check; the ifileerror check below turns it back to
                ' False.
                success = True


            Else
                ' The disk name lookup failed, and this is reported with the same file-error
                ' message.
                ifileerror = True
            End If
        Else
            'no usbdisk or several usbdisks inserted

            If usbdisk.noofusbdisks(True) = 0 Then
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(218, 1), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 2, False, False, False, False, False)
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(224, 2), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 2, False, False, False, False, False)
            End If
        End If


        If ifileerror Then
            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), lang.keyrefsmuli(New Integer() {1, 0, 0, 0}), 3, False, False, False, False, False)
            success = False


        End If
        picprogress.Visible = False

        Return success
    End Function
    ''' <summary>
    ''' Builds the progress caption. A current of -1 gives the plain message; otherwise a 1-based
    ''' counter is shown, so current 0 with total 40 places 1 and 40 between the localized texts.
    ''' </summary>
    Private Sub updateprogress(ByRef picprogress As PictureBox, ByVal current As Long, ByVal total As Long)
        Dim msg As String = lang.names(130)

        If current > -1 Then
            msg = lang.names(231) + (current + 1).ToString + lang.names(88) + total.ToString
        End If

        drawprogress(picprogress, PictureBoxWait, msg, "")

    End Sub

End Class
