Public Class classmenu

    Public title As String          'Name of Menu (Printed at Top)
    Public curpos As Integer        'Current Position in item list
    Public toppos As Integer        'Where Menu Screen starts in the itemlist
    Public action As menuaction     'No, Quit, Selected
    Public count As Integer         'number of options in menu
    Public item(12) As structuremenuitem   'item list

    Public dma As String            'shortcut string, defined for each menu (Direct Menu Action)

    Public Enum menuaction As Integer
        none = 0
        quit = 1
        selected = 2
        left = 4
        right = 8
        dma = 16
        up = 32
        down = 64
        keys = 128
        multiup = 256
        multidown = 512
        incby1 = 1024
        decby1 = 2048
        incby10 = 4096
        decby10 = 8192
    End Enum

    '*****************************************************************
    '*
    '* Function: Draw_Menu
    '*
    '* Description: Draws the visible part of the menu item list,
    '* numbering the items, showing their values and highlighting
    '* the current selection.
    '*
    '* This function uses Global Variables for its Menu Titles, and
    '* item list.
    '*
    '*****************************************************************
    Friend Sub drawmenu(ByVal g As Graphics)
        Dim n As Integer                 'counter for items
        Dim i As Byte                    'counter for screen
        Dim BGC As SolidBrush
        Dim MaskImage As Bitmap
        Dim f2 As Graphics
        Dim s As String                  'temp string
        Dim num As String                'item number string

        '**************************************
        '* Draw The Menu Screen               *
        '**************************************

        n = menus.curpos    'start with current item
        i = 0               'start at top of screen
        BGC = New SolidBrush(backgroundcolour)
        Dim ItemFCL, ValueFCL As SizeF
        Dim V As String
        Dim xpos1, xpos2, topspace, ypos, ypos2 As Integer
        Dim lineheight As Integer = 37
        Dim topspaceheight As Integer = 8
        MaskImage = New Bitmap(480, screenheight - headerheight - footerheight - 8)
        f2 = Graphics.FromImage(MaskImage)
        Cursor.Hide()
        '**************************************
        '* Show Title Bar/Menu                *
        '**************************************
        'Disable Updates of screen until complete, then draw all together
        'To stop flicker effect
        f2.Clear(COLOUR_PALETTE_GOOSEGREY)

        ' With fewer than five items the whole list fits on screen, so drawing starts at item 0
        ' whatever toppos holds. Otherwise it starts at toppos.
        If menus.count < 5 Then n = 0 Else n = CByte(menus.toppos)

        ' Clamps curpos before drawing. With count 0 this leaves curpos at -1 and the loop below
        ' draws nothing.
        If menus.curpos >= menus.count Then menus.curpos = menus.count - 1

        '**************************************
        '* Show List Of Available Items       *
        '**************************************
        While (i < 5) And (n < menus.count)

            s = menus.item(n).name
            V = menus.item(n).value
            ypos = topspaceheight + (i * lineheight)
            ' Only the first ten items get a number. Items 0 to 8 show "1." to "9." and item 9
            ' shows "0.", which matches the digit keys in Menu_KeyPress.
            If (n < 10) Then
                If n < 9 Then
                    num = (n + 1).ToString & "."
                Else
                    num = "0."
                End If
                ItemFCL = g.MeasureString(num, stdsmallfont)
                f2.DrawString(num, stdsmallfont, Brushes.Black, 60, ypos + 7)
            End If
            ItemFCL = f2.MeasureString(s, stdfontbold)      'calculate how many pixels wide this string is?
            Dim FontColor As Color
            Dim bit As Pen
            ' Item flags are bits: 4 greys the item out, 1 shows a value column, and 2 adds the
            ' selection arrows in HighLight_Menu_Value.
            If (menus.item(n).flags And 4) <> 0 Then
                FontColor = COLOUR_PALETTE_FLINTGREY
            Else
                FontColor = Color.Black
            End If

            If (menus.item(n).flags And 1) <> 0 Then
                ValueFCL = f2.MeasureString(V, stdfont)      'calculate how many pixels wide this string is?

                ' Name plus value must fit in 305 px. The value is cut one character at a time
                ' down to five characters, then the name is cut, until both plus "..." fit. The
                ' dots always go on the value.
                If ValueFCL.Width + ItemFCL.Width > 305 Then
                    Dim DotsFCL As SizeF
                    DotsFCL = f2.MeasureString("...", stdfont)
                    Do
                        If V.Length > 5 Then
                            V = V.Substring(0, V.Length - 1)
                            ValueFCL = f2.MeasureString(V, stdfont)
                        Else
                            s = s.Substring(0, s.Length - 1)
                            ItemFCL = f2.MeasureString(s, stdfontbold)
                        End If
                    Loop Until ValueFCL.Width + DotsFCL.Width + ItemFCL.Width < 305
                    V = V + "..."
                End If
                Dim ValueSize As SizeF
                ValueSize = f2.MeasureString(V, stdfont)      'calculate how many pixels wide this string is?
                ' Values are right-aligned so they end at x = 400.
                xpos2 = 400 - CInt(ValueSize.Width)
                bit = New Pen(FontColor)
                bit.DashStyle = Drawing2D.DashStyle.Dash
                ' The dashed leader runs from 10 px after the name to 10 px before the value, on
                ' the text baseline.
                f2.DrawLine(bit, 85 + CInt(ItemFCL.Width) + 10, ypos + CInt(ItemFCL.Height) - 4, xpos2 - 10, ypos + CInt(ItemFCL.Height) - 4)
                bit.Dispose()
                HighLight_Menu_Value(f2, n = menus.curpos, V, xpos2, ypos, FontColor, backgroundcolour, stdfont, menus.item(n).flags)
            End If

            HighLight_Menu_Text(f2, n = menus.curpos, s, 85, ypos, FontColor, backgroundcolour, stdfontbold)
            n += 1
            i += 1


        End While

        '**************************************
        '* More menu options Up               *
        '**************************************
        If menus.toppos > 0 Then
            xpos1 = 20
            ypos = 10
            Dim pa(2) As Point
            pa(0) = New Point(xpos1 + 5, ypos)
            pa(1) = New Point(xpos1, ypos + 5)
            pa(2) = New Point(xpos1 + 10, ypos + 5)
            f2.FillPolygon(stdbrushblack, pa)
        End If

        '**************************************
        '* More Menu Options Down             *
        '**************************************
        If (menus.count - menus.toppos) > 5 Then
            xpos1 = 20
            ypos = MaskImage.Height - 15
            Dim pa(2) As Point
            pa(0) = New Point(xpos1, ypos)
            pa(1) = New Point(xpos1 + 10, ypos)
            pa(2) = New Point(xpos1 + 5, ypos + 5)
            f2.FillPolygon(stdbrushblack, pa)
        End If
        'transfer image to screen, in one hit (less flicker)
        g.DrawImage(MaskImage, 0, (headerheight + 4))
        ' Both the off-screen bitmap and its Graphics are created on every draw, so both must be
        ' disposed here.
        MaskImage.Dispose()
        f2.Dispose()
        BGC.Dispose()

    End Sub

    Public Sub presetmenu(ByVal menuno As Integer, ByRef labtitle As Label, Optional ByVal resetpreservepos As Boolean = True)
        Dim i As Integer
        ' Row layout of lang.menusetup: column 0 is the title index, 1 is the item count, 2 to 11
        ' are name indices and 12 onward are the flags. So count must not exceed 10.
        menus.title = lang.titles(lang.menusetup(menuno, 0))
        menus.count = lang.menusetup(menuno, 1)
        For i = 0 To menus.count - 1
            menus.item(i).name = lang.names(lang.menusetup(menuno, 2 + i))
            menus.item(i).flags = lang.menusetup(menuno, 12 + i)
        Next
        ' Passing False keeps the current curpos and toppos.
        If resetpreservepos Then
            menus.toppos = 0
            menus.curpos = 0
        End If
        menus.action = classmenu.menuaction.none
        labtitle.Text = menus.title
    End Sub

    Public Sub HighLight_Menu_Text(ByVal g As Graphics, ByVal HighLight As Boolean, ByVal Text As String, ByVal XStart As Integer, ByVal YStart As Integer, ByVal Forecolor As Color, ByVal Backcolor As Color, ByVal FontDetails As Font)

        Dim BC As Pen
        Dim BR As SolidBrush
        Dim NC As SolidBrush
        Dim Height As Integer
        Dim gr As Graphics = g

        BC = New Pen(Backcolor)
        BR = New SolidBrush(Backcolor)
        NC = New SolidBrush(Forecolor)

        ' A highlighted name is drawn inverted: the box is filled in the foreground colour and the
        ' text is drawn in white.
        If HighLight Then
            'The screen is highlighed black so we must return the highlight to white
            BC.Dispose()
            BR.Dispose()
            NC.Dispose()
            BC = New Pen(Forecolor)
            BR = New SolidBrush(Forecolor)
            NC = New SolidBrush(Color.White)
        End If

        With gr
            If HighLight Then
                'The screen is highlighed black so we must return the highlight to white
                'Start Rounded Rectangle  Calculate Border Positions
                Dim TextRect As SizeF
                TextRect = .MeasureString(Text, FontDetails) 'calculate how many pixels wide this string is?
                ' Falls back to a 24 px box height when the measured height is 0.
                If TextRect.Height = 0 Then TextRect.Height = 24    '(if dealing with a non text item eg. value images)

                Dim XSize As Integer = CInt(TextRect.Width)     'convert to target height/width
                Height = CInt(TextRect.Height) + 2

                'Upper Top 4 corner
                Dim X1, X2, X3, X4, Y1, Y2, Y3, Y4 As Integer
                ' The rounded box is four 8 px circles plus two overlapping rectangles. Example:
                ' XStart 85 and width 100 give X1 = 80 and X3 = 182, with the right edge at 190. A
                ' text height of 24 makes the box 26 px tall.
                X1 = XStart - 5
                X2 = X1 + 4
                X3 = X1 + XSize + 10 - 8
                X4 = X3 + 4
                Y1 = YStart
                Y2 = Y1 + 4
                Y3 = YStart + Height - 8
                Y4 = Y3 + 4

                Dim y5 As Integer
                'draw edge bounds (not fill)
                .DrawEllipse(BC, X1, Y1, 8, 8)
                .FillEllipse(BR, X1, Y1, 8, 8)      'Upper left corner arc (Top curve left)
                .DrawEllipse(BC, X3, Y1, 8, 8)
                .FillEllipse(BR, X3, Y1, 8, 8)      'Upper right corner arc (Top curve right)
                .DrawEllipse(BC, X1, Y3, 8, 8)
                .FillEllipse(BR, X1, Y3, 8, 8)      'Bottom left corner arc (Bottom curve left)
                .DrawEllipse(BC, X3, Y3, 8, 8)
                .FillEllipse(BR, X3, Y3, 8, 8)      'Bottom right corner arc (Bottom curve Right)
                .DrawLine(BC, X2, Y1, X4, Y1)
                .DrawLine(BC, X1 + XSize + 10, Y2, X1 + XSize + 10, Y4)
                y5 = YStart + Height
                .DrawLine(BC, X2, y5, X4, y5)
                .DrawLine(BC, X1, Y2, X1, Y4)

                .FillRectangle(BR, X2, Y1 + 1, XSize + 10 - 8, Height - 1)
                .FillRectangle(BR, X1 + 1, Y2, XSize + 10 - 1, Height - 8)

            End If
            .DrawString(Text, FontDetails, NC, XStart, YStart)

        End With
        BC.Dispose()
        BR.Dispose()
        NC.Dispose()
        gr = Nothing
        BC = Nothing
        BR = Nothing
    End Sub

    Friend Sub HighLight_Menu_Value(ByVal g As Graphics, ByVal Highlight As Boolean, ByVal Text As String, ByVal XStart As Integer, ByVal YStart As Integer, ByVal Forecolor As Color, ByVal Backcolor As Color, ByVal FontDetails As Font, ByVal SelectionOption As Integer)
        Dim BC As Pen
        Dim BR As SolidBrush
        Dim NC As SolidBrush
        Dim Height As Integer
        Dim gr As Graphics = g

        ' Unlike the name, a highlighted value is not inverted: the box is outlined in the
        ' foreground colour and filled with the background colour.
        BC = New Pen(Forecolor)
        BR = New SolidBrush(Backcolor)
        NC = New SolidBrush(Forecolor)

        With gr
            'Start Rounded Rectangle  Calculate Border Positions
            Dim TextRect As SizeF
            TextRect = .MeasureString(Text, FontDetails) 'calculate how many pixels wide this string is?
            Dim XSize As Integer = CInt(TextRect.Width)     'convert to target height/width
            Height = CInt(TextRect.Height) + 2

            'Upper Top 4 corner
            Dim X1, X2, X3, X4, Y1, Y2, Y3, Y4, X5, y5 As Integer
            X1 = XStart - 5
            If Highlight Then
                'Highlight portion of this item. --- problem with this is that the background image must be re-drawn each time
                X2 = X1 + 4
                ' The value box is 15 px wider than the name box (25 instead of 10). That extra
                ' strip, right of the divider at xpos, holds the arrows.
                X3 = X1 + XSize + 25 - 8
                X4 = X3 + 4
                X5 = X1 + XSize + 25
                Y1 = YStart
                Y2 = Y1 + 4
                Y3 = YStart + Height - 8
                Y4 = Y3 + 4
                y5 = YStart + Height

                'draw edge bounds (not fill)
                .DrawEllipse(BC, X1, Y1, 8, 8)
                .DrawEllipse(BC, X3, Y1, 8, 8)          'Upper right corner arc (Top curve right)
                .DrawEllipse(BC, X1, Y3, 8, 8)          'Bottom left corner arc (Bottom curve left)
                .DrawEllipse(BC, X3, Y3, 8, 8)          'Bottom right corner arc (Bottom curve Right)
                .DrawLine(BC, X2, Y1, X4, Y1)
                .DrawLine(BC, X5, Y2, X5, Y4)
                .DrawLine(BC, X2, y5, X4, y5)
                .DrawLine(BC, X1, Y2, X1, Y4)
                .FillRectangle(BR, X2, Y1 + 1, XSize + 25 - 8, Height - 1)
                .FillRectangle(BR, X1 + 1, Y2, XSize + 25 - 1, Height - 8)

                Dim xpos As Integer = X1 + XSize + 10
                .DrawLine(BC, xpos, Y1, xpos, y5)

                'nasty little triangles pointing to currently selected Value portion of menu item
                If (SelectionOption And 2) <> 0 Then
                    Dim x, y, size As Integer
                    ' The right arrow sits in the upper quarter and the left arrow in the lower
                    ' quarter. The arrow tips stay at xpos + 11, inside the box edge at xpos + 15.
                    y = YStart + Height \ 4 + 1
                    x = xpos + 2 + 3
                    Dim ArrowRight() As Point = {New Point(x, y - 4), New Point(x + 6, y), New Point(x, y + 4)}
                    .FillPolygon(NC, ArrowRight)
                    y = YStart + Height - Height \ 4 - 1
                    Dim ArrowLeft() As Point = {New Point(x + 6, y - 4), New Point(x, y), New Point(x + 6, y + 4)}
                    .FillPolygon(NC, ArrowLeft)

                End If
            End If
            ' X1 + 5 equals XStart, so the text position does not depend on highlighting.
            .DrawString(Text, FontDetails, NC, X1 + 5, YStart)
        End With


        BC.Dispose()
        BR.Dispose()
        NC.Dispose()
        gr = Nothing
        BC = Nothing
        BR = Nothing
    End Sub


    Public Sub Menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Book keeping for Direct Menu Access  (dma)
        Static key As String = ""
        Static key_lastcharindex As Byte = 0

        If menus.dma <> "" Then
            key = key & e.KeyChar
            If key.Length > 4 Then key = key.Substring(1, key.Length - 1)

            ' Each key matching the next dma character is consumed (Handled), so it never reaches
            ' number selection. After the last character matches, action becomes dma and matching
            ' restarts.
            If e.KeyChar = menus.dma.Substring(key_lastcharindex, 1) Then
                e.Handled = True
                menus.action = menuaction.none
                key_lastcharindex += 1
                If key_lastcharindex = menus.dma.Length Then
                    key_lastcharindex = 0
                    menus.action = menuaction.dma
                End If
            Else
                ' A mismatching key only resets progress. It is not tested against the first dma
                ' character, and it can still select by number below.
                key_lastcharindex = 0
            End If

        End If

        '******************************************************************************
        '* Menu Numerical Key Select (0-9)
        '******************************************************************************
        If e.KeyChar >= "0" And e.KeyChar <= "9" And (e.Handled = False) Then
            ' Keys '1' to '9' select items 0 to 8, and '0' selects item 9. A key past the last
            ' item leaves the selection unchanged and sets action to none.
            Dim numtoselect As Byte = CByte(Asc(e.KeyChar)) - 48
            If numtoselect = 0 Then numtoselect = 10
            numtoselect = numtoselect - 1
            If numtoselect < menus.count Then
                menus.curpos = numtoselect
                ' Scrolls the five-row window just far enough to keep the chosen item visible.
                If menus.curpos < menus.toppos Then
                    menus.toppos = menus.curpos
                ElseIf menus.curpos > (menus.toppos + 4) Then
                    menus.toppos = menus.curpos - 4
                End If
                menus.action = menuaction.selected
            Else
                menus.action = menuaction.none
            End If
        End If

    End Sub


    ''' <summary>
    ''' Like the other navigation methods, this acts on the shared menus instance, not on Me.
    ''' </summary>
    Public Sub Menu_Up()
        If menus.curpos > 0 Then
            menus.curpos = menus.curpos - 1
        Else
            'wrap around to bottom
            menus.curpos = menus.count - 1
            If menus.count > 5 Then
                menus.toppos = menus.count - 5
            Else
                menus.toppos = 0
            End If
            If menus.toppos < 0 Then menus.toppos = 0
        End If

        ' curpos moved by only one, so scrolling one row keeps it visible.
        If menus.curpos < menus.toppos Then
            menus.toppos = menus.toppos - 1
        End If
    End Sub

    Public Sub Menu_Down()
        If menus.curpos < menus.count - 1 Then
            menus.curpos = menus.curpos + 1
        Else        'wrap around to top
            menus.curpos = 0
            menus.toppos = 0
        End If
        ' Row index 4 is the last visible row.
        If menus.curpos > (menus.toppos + 4) Then
            menus.toppos = menus.toppos + 1
        End If
    End Sub

    Public Sub backupto(ByRef targetclass As PRILATEC.classmenu)
        Dim i As Byte
        targetclass.title = Me.title
        targetclass.curpos = Me.curpos
        targetclass.toppos = Me.toppos
        targetclass.action = Me.action
        targetclass.count = Me.count
        ' Items 0 to 9 are copied, covering the ten slots presetmenu can fill.
        For i = 0 To 9
            targetclass.item(i) = Me.item(i)
        Next
        targetclass.dma = Me.dma

    End Sub

    Public Sub restorefrom(ByRef sourceclass As PRILATEC.classmenu)
        Dim i As Byte
        Me.title = sourceclass.title
        Me.curpos = sourceclass.curpos
        Me.toppos = sourceclass.toppos
        Me.action = menuaction.none   'reset to zero to avoid double taps.
        Me.count = sourceclass.count
        For i = 0 To 9
            Me.item(i) = sourceclass.item(i)
        Next
        Me.dma = sourceclass.dma
    End Sub

    Public Sub clear(Optional ByVal resetpreservepos As Boolean = True)
        If resetpreservepos Then
            menus.toppos = 0
            menus.curpos = 0
        End If
        ' An empty dma turns off shortcut matching in Menu_KeyPress.
        menus.dma = ""
        menus.count = 0
        For i As Integer = 0 To menus.item.Length - 1
            menus.item(i).name = ""
            menus.item(i).flags = 0
        Next
        menus.action = menuaction.none
    End Sub

    Public Sub togglesetting(ByRef variable As VariantType, ByVal min As VariantType, ByVal max As VariantType, ByVal action As Integer)
        ' menuaction values are single bits, so the left bit is tested with And. Any other action
        ' steps up.
        If (action And PRILATEC.classmenu.menuaction.left) <> 0 Then
            variable = variable - 1
        Else
            variable = variable + 1
        End If
        ' Steps wrap around. Example: with min 0 and max 2, stepping right from 2 gives 3, which
        ' wraps to 0.
        If variable > max Then
            variable = min
        ElseIf variable < min Then
            variable = max
        End If
    End Sub
End Class
