' A settings menu for viewing and editing the instrument's serial number, model type and
' additional notes, drawn through the shared menus object. Keyboard keys and the four soft buttons
' all end up setting menus.action, and menuactions acts on it. Before acting, menuactions
' snapshots the menu state and pauses the header timer. Afterwards, unless the action was quit, it
' restores the snapshot, rebuilds the item text, redraws and restarts the timer. The serial number
' is edited with alphain, the notes with editStringList, and the model with an alist chooser
' opened by the menu's dma action, which also caps the "normal" and "span" method resolutions.
Partial Public Class MenuServiceSettingsInstr
    ''' <summary>
    ''' Header image, 480 pixels wide and globals.headerheight tall; it is redrawn in place on every
    ''' timer tick and handed to picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As Bitmap = New Bitmap(480, globals.headerheight)
    ''' <summary>
    ''' When True, the next KeyUp only clears this flag and skips the soft-button release and the
    ''' left/right handling.
    ''' </summary>
    Public buttonheld As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Lays out the controls with a temporary Graphics, resets and fills the menu through
    ''' setuptext(True), then calls the tick handler directly so the header is drawn before the
    ''' timer first fires.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim g As Graphics = Me.CreateGraphics()

        globals.layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()

        Me.BackColor = backgroundcolour
        setuptext(True)
        timerUpdateHeader_Tick(sender, e)
    End Sub

    ''' <summary>
    ''' Copies instrument fields into the items' display values; the notes item never shows the text
    ''' itself, only "set" or "none" (for example modlist "abc" shows "set").
    ''' </summary>
    Public Sub menuupdate()
        menus.item(0).value = instrument.serialno
        menus.item(1).value = instrument.model
        If instrument.modlist <> "none" Then
            menus.item(2).value = "set"
        Else
            menus.item(2).value = "none"
        End If
    End Sub


    ''' <summary>
    ''' Disabling the header timer keeps tick redraws from running while a dialog opened below is on
    ''' screen; it is re-enabled at the end on every path except quit.
    ''' </summary>
    Public Sub menuactions()
        Dim bu As classmenu = New classmenu

        timerUpdateHeader.Enabled = False
        ' The snapshot in bu is restored only at the end, when the action is not quit.
        menus.backupto(bu)
        ' Select and step actions are ignored on disabled items, but the dma and quit checks
        ' further down still run.
        If (menus.item(menus.curpos).flags And structuremenuitem.flagsdef.disabled) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                Select Case menus.curpos
                    Case 0 'serial no
                        ' Serial numbers are at most 7 characters, with lower case and case
                        ' switching turned off; lcase is set back to True once the dialog closes
                        ' so later users of alphain get it again.
                        alphain.title = menus.title
                        alphain.caption = "Serial No:"
                        alphain.text = instrument.serialno
                        alphain.maxtextlen = 7
                        alphain.lcase = False
                        alphain.allowcase = False
                        alphain.showdialog()
                        alphain.lcase = True
                        ' Only an Enter result stores the value, saves the instrument, sends the
                        ' serial number to polsensor and saves its settings; any other result
                        ' changes nothing.
                        If alphain.action = classalphain.alphainaction.enter Then
                            instrument.serialno = alphain.text
                            instrument.save()
                            polsensor.sendserialno(instrument.serialno)
                            polsensor.savepolnv()
                        End If
                    ' Item 1 (model) has no Case, so selecting it does nothing; the model changes
                    ' only through the dma action.
                    Case 2
                        editStringList("Addition Notes", instrument.modlist, 3, "", True, False, 16)
                        ' An empty notes list is stored as the "none" marker that menuupdate
                        ' tests.
                        If instrument.modlist = "" Then
                            instrument.modlist = "none"
                        End If
                        instrument.modlist_save()

                End Select

                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.incby1 Or classmenu.menuaction.decby1 Or classmenu.menuaction.incby10 Or classmenu.menuaction.decby10)) <> 0 Then
                Dim m As Integer = menus.curpos

                menus.action = classmenu.menuaction.none

            End If
        End If

        ' The dma action opens a list of the six model codes with the current model preselected.
        If (menus.action And classmenu.menuaction.dma) <> 0 Then
            Dim i As Integer
            Dim arraycurvals(5) As String
            arraycurvals(0) = "ADP430"
            arraycurvals(1) = "ADP450"
            arraycurvals(2) = "ADS435"
            arraycurvals(3) = "ADS455"
            arraycurvals(4) = "ADS438"
            arraycurvals(5) = "ADS458"
            Dim arr() As String = arraycurvals
            ' cur starts at 0, so a model not in the list preselects the first entry; a model of
            ' "ADS455" gives cur 3.
            Dim cur As Byte = 0
            For i = 0 To UBound(arr)
                If instrument.model = arr(i) Then
                    cur = CByte(i)
                End If
            Next
            alist.autolistfromarray(cur, "Model Type", arr, False)
            ' On selection the model becomes arr(cur), and the setup calls then derive the
            ' model-dependent settings, including maxresol, which the checks below compare
            ' against.
            If alist.action = classalist.actionresult.selected Then
                instrument.model = arr(cur)
                instrument.setupmaxresol()
                instrument.setupusepeltier()
                instrument.setupwavelenspecific()
                If alist.action = classalist.actionresult.selected Then
                    ' Each check copies the stored method into methodtoedit, lowers one field to
                    ' maxresol and writes it back by index; with resol 5 and maxresol 3 the stored
                    ' resol becomes 3.
                    If methods.items.Item(methods.findindex("normal")).resol > instrument.maxresol Then
                        methods.copycontents(methods.items.Item(methods.findindex("normal")), methodtoedit)
                        methodtoedit.resol = instrument.maxresol
                        methods.edit(methodtoedit, methods.findindex("normal"))
                    End If
                    ' This reads the stored method again, so it already includes any resol change
                    ' made just above.
                    If methods.items.Item(methods.findindex("normal")).secresol > instrument.maxresol Then
                        methods.copycontents(methods.items.Item(methods.findindex("normal")), methodtoedit)
                        methodtoedit.secresol = instrument.maxresol
                        methods.edit(methodtoedit, methods.findindex("normal"))
                    End If
                    If methods.items.Item(methods.findindex("span")).resol > instrument.maxresol Then
                        methods.copycontents(methods.items.Item(methods.findindex("span")), methodtoedit)
                        methodtoedit.resol = instrument.maxresol
                        methods.edit(methodtoedit, methods.findindex("span"))
                    End If
                    If methods.items.Item(methods.findindex("span")).secresol > instrument.maxresol Then
                        methods.copycontents(methods.items.Item(methods.findindex("span")), methodtoedit)
                        methodtoedit.secresol = instrument.maxresol
                        methods.edit(methodtoedit, methods.findindex("span"))
                    End If
                    ' The instrument is saved once, after the model and any method caps have been
                    ' written.
                    instrument.save()
                End If
            End If
        ElseIf (menus.action And classmenu.menuaction.quit) <> 0 Then
            ' Setting DialogResult closes the form when it is shown as a dialog, so the redraw
            ' below is skipped for quit.
            Me.DialogResult = DialogResult.Cancel
        End If

        ' Because setuptext runs after restorefrom, the positions it sets are the ones left in
        ' place.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(bu)
            setuptext()
            menuupdate()
            Dim g As Graphics = Me.CreateGraphics()
            menus.drawmenu(g)
            g.Dispose()
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' With init True the menu is cleared first; otherwise the same three items are set up again
    ''' over the existing ones. Either way title, positions and values are rewritten.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        If init = True Then
            menus.clear(True)
        End If

        menus.title = "Instrument Details"
        menus.item(0).setup("Serial No", 1, "")
        menus.item(1).setup("Model Type", 1, "")
        menus.item(2).setup("Additional Notes", 1, "")
        ' count 3 limits navigation to items 0 to 2, and the cursor and scroll go back to the top.
        menus.count = 3: menus.toppos = 0: menus.curpos = 0
        menus.dma = "9365"

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()
    End Sub


#Region "Key Presses"
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress

        ' menus turns the key into an action; menuactions runs only if an action was set.
        menus.Menu_KeyPress(sender, e)

        If menus.action <> 0 Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' KeyDown only shows the button as pressed; the action fires on KeyUp through the matching
    ''' MouseUp handler, mirroring a mouse press and release.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown

        ' A synthetic left-button event at 0,0, since the handlers only need a MouseEventArgs to
        ' pass on.
        Dim mevent As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape 'btn_Esc
                picboxSoftA_MouseDown(sender, mevent)
            Case Keys.F2, Keys.Up 'btn_Up
                picboxSoftB_MouseDown(sender, mevent)
            Case Keys.F3, Keys.Down 'btn_Down
                picboxSoftC_MouseDown(sender, mevent)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, mevent)

        End Select

    End Sub


    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        Dim mevent As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        ' A held button suppresses this one release, and the flag is cleared for the next key.
        If Not buttonheld Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape 'btn_Esc
                    picboxSoftA_MouseUp(sender, mevent)
                Case Keys.F2, Keys.Up 'btn_Up
                    picboxSoftB_MouseUp(sender, mevent)
                Case Keys.F3, Keys.Down 'btn_Down
                    picboxSoftC_MouseUp(sender, mevent)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, mevent)
                Case Keys.Left 'btn_Left
                    ' Left and Right act only on items flagged cankeynumbadjust, then go through
                    ' menuactions like the other actions.
                    If ((menus.item(menus.curpos).flags And structuremenuitem.flagsdef.cankeynumbadjust) <> 0) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right 'btn_Right
                    If ((menus.item(menus.curpos).flags And structuremenuitem.flagsdef.cankeynumbadjust) <> 0) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If

            End Select
        Else
            buttonheld = False
        End If

    End Sub
#End Region


#Region "Click Events"
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft button A always quits, whatever the current item.
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Up and Down move the cursor and redraw directly, bypassing menuactions, so no snapshot
        ' is taken.
        menus.Menu_Up()

        Dim g As Graphics = Me.CreateGraphics()
        menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Down()

        Dim g As Graphics = Me.CreateGraphics()
        menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub
#End Region


#Region "Picboxes"
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        ' Press only recolours the button; the click is raised from MouseUp.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Label index 1 is passed as a literal, while the other buttons use enumKeyReferencesindex
        ' names.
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
        drawbutton(lang.keyrefs(enumKeyReferencesindex.kup), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(enumKeyReferencesindex.kdown), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(enumKeyReferencesindex.kenter), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The same bitmap is redrawn and assigned again each tick, so the picture box picks up the
        ' new header.
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
#End Region

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' A full repaint clears to the background colour, then draws the frame and the menu on
        ' top.
        e.Graphics.Clear(Me.BackColor)

        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)

    End Sub
End Class
