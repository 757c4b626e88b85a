' Presents a two-level options dialog for the syslog view: a main list (display order, type
' filter, view event, export) and a sub-list of six on/off type toggles, switched by the mode
' field. Key and soft-button input sets menus.action, which menuactions consumes; it updates
' filter, order or the result flags, then setuptext and menuupdate rebuild labels and values
' before drawmenu repaints. allowexport and allowviewevent are never set True here, so they come
' from outside before the form is shown, while order, filter, viewevent and exporttousb hold the
' outcome after it closes. A timer redraws the header while the menu is idle and is switched off
' at the start of each action.
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

Public Class MenuDataSyslogOptions

#Region "Variables"

    ' Options
    Const MODEMENU As Integer = 0
    Const MODEFILTER As Integer = 1
    ''' <summary>
    ''' Selects which list is shown, MODEMENU for the main options or MODEFILTER for the six type
    ''' toggles; setuptext, menuupdate and menuactions all branch on it.
    ''' </summary>
    Dim mode As Integer

    ''' <summary>
    ''' Bitmask of six syslog types, bit i for filter item i; 63 (binary 111111) means every type is
    ''' on, and 0 is refused when leaving the filter list.
    ''' </summary>
    Public filter As Long

    ''' <summary>
    ''' Index into ordertext, so it must stay 0 or 1; togglesetting steps it within 0..1 and the
    ''' list choice sets it directly.
    ''' </summary>
    Public order As Integer
    Const ORDERNEWFIRST As Boolean = False
    Const ORDEROLDFIRST As Boolean = True
    Dim ordertext(1) As String

    ' Bitmap for the header's new image
    Private headerbitmap As New Bitmap(480, headerheight)

    ''' <summary>
    ''' Result flags cleared on every Load and set only just before a quit, so the caller can tell a
    ''' view or export request from a plain cancel.
    ''' </summary>
    Public exporttousb As Boolean
    Public viewevent As Boolean
    ''' <summary>
    ''' setuptext marks the View and export items unselectable (flag 4) when these are False, and
    ''' choosing an order or entering the filter list clears both.
    ''' </summary>
    Public allowexport As Boolean
    Public allowviewevent As Boolean
    ''' <summary>
    ''' When True, the next KeyUp is swallowed and the flag reset, so that release triggers no
    ''' button action.
    ''' </summary>
    Public buttonheld As Boolean

#End Region

#Region "Setup"

    ''' <summary>
    ''' Resets mode, cursor and result flags, builds the menu from scratch, and draws the header
    ''' once before starting its timer so it shows before the first tick.
    ''' </summary>
    Private Sub frmOBDAREX_MainMenuDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load

        ' Set object graphics
        Dim g As Graphics = Me.CreateGraphics
        layoutstdobjects(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo, g)
        g.Dispose()

        Me.BackColor = backgroundcolour
        mode = MODEMENU
        ordertext(0) = lang.values(111)
        ordertext(1) = lang.values(110)
        exporttousb = False
        viewevent = False

        menus.curpos = 0
        menus.toppos = 0

        Call setuptext(True)
        Call timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

    End Sub

    ''' <summary>
    ''' Fills item values from current state. In filter mode each item shows lang.values of its bit:
    ''' for filter 5 (binary 101) and i = 2, 5 And 4 = 4, divided by 4 gives 1, so lang.values(1);
    ''' for i = 1, 5 And 2 = 0 gives lang.values(0).
    ''' </summary>
    Public Sub menuupdate()

        If mode = MODEFILTER Then
            Dim i As Integer
            For i = 0 To 5
                menus.item(i).value = lang.values(CInt(0.0# + (filter And CLng(2.0# ^ i)) / (2.0# ^ i)))
            Next
        Else
            menus.item(0).value = ordertext(order)
            ' Only the all-on mask 63 shows lang.values(2); any partial mask shows lang.values(3).
            If filter = 63 Then
                menus.item(1).value = lang.values(2)
            Else
                menus.item(1).value = lang.values(3)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Consumes menus.action set by the key and button handlers. An item with flag 4 gets no item
    ''' action, but the quit and redraw handling at the end still runs; a quit either leaves the
    ''' filter list or closes the form, and anything else rebuilds and redraws the menu.
    ''' </summary>
    Public Sub menuactions()

        Dim m As New classmenu

        timerUpdateHeader.Enabled = False

        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If mode = MODEFILTER Then
                ' Get current value
                Dim value As Integer = CInt((filter And CLng(2.0# ^ menus.curpos)) / (2.0# ^ menus.curpos))

                ' End condition; return new value
                If (menus.action And classmenu.menuaction.selected) <> 0 Then
                    alist.autolist(value, menus.item(menus.curpos).name, 0, 2)
                    If alist.action = classalist.actionresult.selected Then
                        ' Clear the item's bit with 255 minus 2^curpos, then OR the chosen value
                        ' back in: filter 63, curpos 2, value 0 gives 63 And 251 = 59.
                        filter = (filter And CLng(255 - (2 ^ menus.curpos))) Or _
                                 CLng(value * 2 ^ menus.curpos)
                    End If
                    menus.action = classmenu.menuaction.none
                ElseIf (menus.action And 12) <> 0 Then
                    ' If right has been pressed, allow controls to be used
                    togglesetting(value, 0, 1, CInt(menus.action))
                    ' Same bit write as for a list choice, after togglesetting has stepped value
                    ' within 0..1 according to the action.
                    filter = (filter And CLng((255 - (2 ^ menus.curpos)))) Or CLng(value * 2 ^ menus.curpos)
                    menus.action = classmenu.menuaction.none
                End If
            Else
                ' Enter or not selection of the menu option
                If ((menus.action And classmenu.menuaction.selected) <> 0) Then

                    ' Item 0 offers a choice of display order; it also clears both permissions, so
                    ' View and export are unselectable when the list is rebuilt.
                    If menus.curpos = 0 Then
                        Call alist.autolistfromarray(order, menus.item(menus.curpos).name, ordertext, False)
                        allowexport = False
                        allowviewevent = False
                        menus.action = classmenu.menuaction.none
                    ElseIf menus.curpos = 1 Then
                        ' Item 1 enters the filter list with the cursor at its top.
                        mode = MODEFILTER
                        menus.curpos = 0
                        menus.toppos = 0
                        allowexport = False
                        allowviewevent = False
                        menus.action = classmenu.menuaction.none
                    ElseIf menus.curpos = 2 And allowviewevent Then
                        viewevent = True
                        menus.action = classmenu.menuaction.quit
                    ElseIf menus.curpos = 3 And allowexport Then
                        exporttousb = True
                        menus.action = classmenu.menuaction.quit
                    End If

                ElseIf ((menus.action And 12) <> 0) Then

                    ' Toggle display order
                    If menus.curpos = 0 Then
                        togglesetting(order, 0, 1, CInt(menus.action))
                    End If
                    menus.action = classmenu.menuaction.none

                End If
            End If
        End If

        ' A dma action is left as is: nothing is redrawn and the header timer stays off.
        If ((menus.action And classmenu.menuaction.dma) <> 0) Then
        ElseIf ((menus.action And classmenu.menuaction.quit) <> 0) Then
            If mode = MODEFILTER Then
                ' At least one type must stay selected, so with filter 0 a dialog is shown and the
                ' filter list stays open.
                If filter = 0 Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(214, 1), lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False)
                    menus.action = classmenu.menuaction.none
                Else
                    ' Back to the main list with the cursor on the filter item; rebuilding makes
                    ' item 1 reflect the new mask.
                    mode = MODEMENU
                    menus.curpos = 1
                    menus.toppos = 0
                    Call setuptext()
                    menuupdate()
                    Dim g As Graphics = Me.CreateGraphics
                    menus.drawmenu(g)
                    g.Dispose()
                    timerUpdateHeader.Enabled = True
                End If
            Else
                timerUpdateHeader.Enabled = False
                ' Closing from the main list always returns Cancel; callers tell outcomes apart
                ' through viewevent and exporttousb.
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            End If
        Else
            ' Any other action rebuilds labels and values and repaints the menu.
            Call setuptext()
            menuupdate()
            Dim g As Graphics = Me.CreateGraphics
            menus.drawmenu(g)
            g.Dispose()
            timerUpdateHeader.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Builds the item labels for the current mode; init clears the menu first, as Load needs,
    ''' while later calls overwrite items in place and reset count.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)

        If init Then
            menus.clear(True)
        End If
        If mode = MODEFILTER Then
            Dim i As Integer
            For i = 0 To 5
                ' Type text is indexed from 1 while items start at 0, so item i shows type i + 1
                ' and maps to bit i of filter.
                menus.item(i).setup(syslog.typetext(i + 1, False), 3, "")
            Next
            menus.count = 6
            labTitle.Text = lang.names(204)
        Else
            menus.item(0).setup(lang.names(203), 3, "")
            menus.item(1).setup(lang.names(204), 1, "")
            menus.item(2).setup(lang.names(241), 0, "")
            menus.item(3).setup(lang.names(232), 0, "")

            menus.count = 4

            ' Set the 'View' button to be unselectable if not permitted
            If allowviewevent Then
                menus.item(2).flags = 0
            Else
                menus.item(2).flags = 4
            End If

            ' Set the 'Upload' button to be unselectable if not permitted
            If allowexport Then
                menus.item(3).flags = 0
            Else
                menus.item(3).flags = 4
            End If


            labTitle.Text = lang.names(202)
        End If
        labTitle.Font = stdfont
        ' Values are refreshed last so they match the labels just set.
        Call menuupdate()


    End Sub

    ''' <summary>
    ''' The menu object interprets the key; only a resulting nonzero action is processed.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
    Handles Me.KeyPress

        menus.Menu_KeyPress(sender, e)
        If CInt(menus.action) <> 0 Then Call menuactions()

    End Sub

    ''' <summary>
    ''' A key press only mimics a soft-button press by changing its colour; the action itself fires
    ''' on KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles Me.KeyDown

        Dim mea As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        Select Case e.KeyCode
            Case Keys.Escape, Keys.F1
                picboxSoftA_MouseDown(sender, mea)
            Case Keys.Up, Keys.F2
                picboxSoftB_MouseDown(sender, mea)
            Case Keys.Down, Keys.F3
                picboxSoftC_MouseDown(sender, mea)
            Case Keys.Enter, Keys.F4
                picboxSoftD_MouseDown(sender, mea)
        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles Me.KeyUp

        Dim mea As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        If buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.Escape, Keys.F1
                    picboxSoftA_MouseUp(sender, mea)
                Case Keys.Up, Keys.F2
                    picboxSoftB_MouseUp(sender, mea)
                Case Keys.Down, Keys.F3
                    picboxSoftC_MouseUp(sender, mea)
                Case Keys.Enter, Keys.F4
                    picboxSoftD_MouseUp(sender, mea)
                Case Keys.Left
                    ' Left and Right act only on items with flag 2 set, and go straight to
                    ' menuactions without a soft button.
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        Call menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        Call menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If

    End Sub

#End Region

#Region "Controls"

    ''' <summary>
    ''' Click handlers have no Handles clause; they run from the matching MouseUp, whether it came
    ''' from the mouse or a key release.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Normal menu: Cancel key
        menus.action = classmenu.menuaction.quit
        menuactions()

    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Normal menu: Up key
        menus.Menu_Up()
        ' Scrolling only moves the cursor, so just the menu is redrawn without rebuilding labels.
        Dim g As Graphics = Me.CreateGraphics
        menus.drawmenu(g)
        g.Dispose()

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Normal menu: Down key
        menus.Menu_Down()
        Dim g As Graphics = Me.CreateGraphics
        menus.drawmenu(g)
        g.Dispose()

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Normal menu: Enter key
        menus.action = classmenu.menuaction.selected
        menuactions()

    End Sub

    ' Soft button A - General function: cancel
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles picboxSoftA.Paint
        Dim t As String = lang.keyrefs(1)
        drawbutton(t, e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ' Soft button B - General function: scroll up menu
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles picboxSoftB.Paint
        Dim t As String = lang.keyrefs(6)
        drawbutton(t, e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ' Soft button C - General function: scroll down menu
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles picboxSoftC.Paint
        Dim t As String = lang.keyrefs(7)
        drawbutton(t, e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ' Soft button D - General function: OK/Enter/Select
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
    Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles picboxSoftD.Paint
        Dim t As String = lang.keyrefs(8)
        drawbutton(t, e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

#End Region

#Region "Repeat"

    ' Screen header
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles timerUpdateHeader.Tick

        ' The same headerbitmap is redrawn on each tick and reassigned to the picture box.
        drawHeader(headerbitmap, lang.names(196))
        picboxHeaderInfo.Image = headerbitmap
    End Sub

#End Region

#Region "Paint"

    Private Sub frmOBDAREX_MainMenu_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles Me.Paint

        ' Full repaint in order: background, frame, then menu items.
        e.Graphics.Clear(Me.BackColor)

        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)

    End Sub

#End Region

End Class
