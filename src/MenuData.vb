''' <summary>
''' Shows a five-item menu for working with stored data: view saved data, view the system log, copy
''' or move PDFs to a USB disk, and export results. The keyboard and four on-screen soft buttons
''' drive the shared menus object. Each handler sets menus.action and calls menuactions, which picks
''' the job by the selected item's displayed text, runs it, and then either closes the dialog or
''' restores and redraws the menu. setuptext rebuilds the items, and menuupdate then flags them, so
''' the two must run in that order. A timer keeps the header image current while the menu waits for
''' input.
''' </summary>
Public Class MenuData
    ''' <summary>
    ''' headerbitmap is 480 pixels wide and headerheight tall, and every timer tick redraws it in
    ''' place. stats is keyed by this form's ToString text, records each key and is saved when the
    ''' form closes.
    ''' </summary>
    Private presetmenuindex As Integer = 61, headerbitmap As New Bitmap(480, headerheight), stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' While True, the next KeyUp only resets this flag, and no key statistics or soft-button
    ''' action are produced for it.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' A temporary Graphics object is used only to lay out the soft buttons, title and header, and
    ''' is disposed straight after. The header tick is called once by hand so the header shows
    ''' before the first timer interval passes.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim G As Graphics = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, G)
        G.Dispose()

        Me.BackColor = backgroundcolour
        picExporting.BackColor = backgroundcolour
        picExporting.Visible = False

        setuptext(True)
        menuupdate()
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub
    ''' <summary>
    ''' Items 2 and 3 (copy and move PDFs) get the dma flag when local files are not available, and
    ''' menuactions ignores a selection of an item with that flag. This method only ever sets the
    ''' flag, so an item is re-enabled only when setuptext rebuilds it.
    ''' </summary>
    Public Sub menuupdate()
        If pdfoutput.localfilesavailable = False Then
            menus.item(2).flags = classmenuitem.itemflags.dma
            menus.item(3).flags = classmenuitem.itemflags.dma
        End If
    End Sub
    ''' <summary>
    ''' The lang.names indexes used here (13, 196, 283, 284, 285) are the same strings menuactions
    ''' matches in its Select Case. Changing one side without the other leaves that item doing
    ''' nothing. count is set to 5 to match the items filled.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then
            menus.clear(True)
        End If
        menus.clear(True)
        With lang
            menus.title = .titles(55)
            menus.item(0).setup(.names(13), 0, "")
            menus.item(1).setup(.names(196), 0, "")
            menus.item(2).setup(.names(283), 0, "")
            menus.item(3).setup(.names(284), 0, "")
            menus.item(4).setup(.names(285), 0, "")
            menus.count = 5
            Me.labTitle.Text = menus.title
            menuupdate()
        End With

    End Sub
    Public Sub menuactions()
        Dim response As Integer, backup As New classmenu, yesno As String = lang.dialogsnext(227, 1), G As Graphics = Me.CreateGraphics, exportsingle As Boolean = False
        Dim usbdone As Boolean = False
        ' The header timer stays off while an action runs, and it is turned back on only on the
        ' path where the dialog does not quit.
        timerUpdateHeader.Enabled = False
        ' The snapshot is taken before any child dialog or popup runs. It is put back near the end
        ' so the menu returns to the state it had before the action.
        menus.backupto(backup)
        ' Selecting an item with the dma flag skips all dispatch, but the quit and redraw steps
        ' below still run.
        If (menus.item(menus.curpos).flags And classmenuitem.itemflags.dma) = 0 Then
            If menus.action And classmenu.menuaction.selected Then
                ' Dispatch compares the item's displayed text with the lang strings, so the five
                ' names must all differ.
                Select Case menus.item(menus.curpos).name
                    Case lang.names(13)
                        MenuDataSaved.ShowDialog()
                    Case lang.names(196)
                        MenuDataSyslog.ShowDialog()
                    Case lang.names(283)
                        ' The message is drawn straight onto the form before the copy, which
                        ' blocks, so the user sees it while the copy runs.
                        DrawPopupMessage(G, lang.dialogs(232), stdfont, "")
                        ' Only a successful copy sets usbdone, which closes this dialog further
                        ' down. A failure shows an error popup and leaves the menu open.
                        If usbdisk.copypdf Then
                            usbdone = True
                            syslog.add(classsyslog.types.utilities, "PDFs copied to USB.")
                        Else
                            msgpopup.showdialog(lang.dialogs(9), yesno, lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False)
                        End If
                    Case lang.names(284)
                        DrawPopupMessage(G, lang.dialogs(233), stdfont, "")
                        If usbdisk.movepdf Then
                            usbdone = True
                            syslog.add(classsyslog.types.utilities, "PDFs moved to USB.")
                        Else
                            msgpopup.showdialog(lang.dialogs(9), yesno, lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False)
                        End If
                    Case lang.names(285)
                        exportsingle = True
                        ' The user is asked about clearing only if the export succeeds. A response
                        ' of 4 clears the saved results and keeps exportsingle True, so the system
                        ' log is also exported. A response of 1 skips the log export. Any other
                        ' response still exports the log without clearing.
                        If optics.result.exporttousb(Me.picExporting, "", optics.result.noofsavedresults(False), Me.PictureBoxWait) Then
                            response = msgpopup.showdialog(lang.names(285), lang.dialogsnext(250, 1), lang.keyrefsmuli(1, 0, 18, 19), 4, True, False, False, False, False)
                            If response = 4 Then
                                optics.result.clearall()
                                syslog.add(classsyslog.types.utilities, "Saved results cleared.")
                            ElseIf response = 1 Then
                                exportsingle = False
                            End If
                            If exportsingle Then
                                ' The form is repainted before the log export draws onto
                                ' picExporting and PictureBoxWait.
                                Me.Refresh()
                                syslog.exporttousb(Me.picExporting, Me.PictureBoxWait, 255, 0)
                            End If
                        End If
                End Select
                ' Only a successful copy or move closes the dialog. Every other selection resets
                ' action to none so the menu stays open.
                If usbdone Then menus.action = classmenu.menuaction.quit Else menus.action = classmenu.menuaction.none
            Else
                ' Arrow actions that reach here are simply cleared, so they do not count as quit
                ' below.
                If menus.action And (classmenu.menuaction.up Or classmenu.menuaction.down Or classmenu.menuaction.left Or classmenu.menuaction.right) Then
                    Dim tempitem As Integer = menus.curpos
                    menus.action = classmenu.menuaction.none
                End If
            End If
        End If
        ' When action carries the dma bit, the quit check is skipped and DialogResult is not set.
        If menus.action And classmenu.menuaction.dma Then
        Else
            If menus.action And classmenu.menuaction.quit Then
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            End If
        End If
        ' Restoring can bring back old item flags, so menuupdate runs again before the redraw. On
        ' quit none of this runs, and setting DialogResult closes the form.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(backup)
            menuupdate()
            menus.drawmenu(G)
            timerUpdateHeader.Enabled = True
        End If
        G.Dispose()
    End Sub

    ''' <summary>
    ''' The menu object turns the key into an action, and any nonzero action is handled at once.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, PRILATEC.stats.statskeyheld.notheld)
        menus.Menu_KeyPress(sender, e)
        If menus.action Then menuactions()
    End Sub

    ''' <summary>
    ''' KeyDown only shows the pressed colour through the MouseDown handlers, and the action fires
    ''' on KeyUp. For example, Escape or F1 maps to button A (quit), and Enter or F4 maps to button
    ''' D (select). A dummy left-button mouse event at 0,0 is passed along.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim ee As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, ee)
            Case Keys.Up, Keys.F2
                picboxSoftB_MouseDown(sender, ee)
            Case Keys.Down, Keys.F3
                picboxSoftC_MouseDown(sender, ee)
            Case Keys.Enter, Keys.F4
                picboxSoftD_MouseDown(sender, ee)
        End Select
    End Sub
    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim ee As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        If Not (buttonheld) Then
            stats.recordkey(e.KeyCode, PRILATEC.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, ee)
                Case Keys.Up, Keys.F2
                    picboxSoftB_MouseUp(sender, ee)
                Case Keys.Down, Keys.F3
                    picboxSoftC_MouseUp(sender, ee)
                Case Keys.Enter, Keys.F4
                    picboxSoftD_MouseUp(sender, ee)
                ' Left and Right act only when the current item's flags include the left bit.
                ' menuactions then clears these actions without doing anything further.
                Case Keys.Left
                    If menus.item(menus.curpos).flags And classmenuitem.itemflags.left Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If menus.item(menus.curpos).flags And classmenuitem.itemflags.left Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub
    ''' <summary>
    ''' The Click handlers have no Handles clause and are reached only from the matching MouseUp
    ''' handler.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Moving the cursor only redraws the menu with a temporary Graphics object. It does not go
        ' through menuactions, so the header timer keeps running.
        menus.Menu_Up()
        Dim G As Graphics = Me.CreateGraphics
        menus.drawmenu(G)
        G.Dispose()
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Down()
        Dim G As Graphics = Me.CreateGraphics
        menus.drawmenu(G)
        G.Dispose()
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' The colour is restored first and then the click runs, so both mouse and keyboard act on
    ''' release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft button paints its own localised caption from lang.keyrefs, here index 1; B, C
        ' and D use 6, 7 and 8.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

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

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The same bitmap is redrawn with the current title and reassigned to the header picture
        ' box.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub


    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' A full repaint clears the form to its background, draws the frame and then the menu, so
        ' the menu always draws on top.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub MenuSetup_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics gathered while the form was open are written out when it closes.
        stats.save()
    End Sub

End Class
