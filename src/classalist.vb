' Keeps the state of a pop-up list chooser and draws it: a title, the item strings, the
' highlighted index and the first visible index. The methods fill the shared alist instance, reset
' its action and open frmOBDAREX_ListDialog modally. drawlist renders up to ten items in two
' columns of five on an offscreen bitmap, scrolling in steps of five so curpos stays on the page.
' The autolist and autolistfromarray overloads seed curpos from a caller's variable and write the
' chosen index back only when the dialog returns OK.
Option Explicit On

Imports PRILATEC.globals
Imports PRILATEC.colourandconnect
Imports System.Drawing
Imports System.Windows.Forms

Public Class classalist
    ''' <summary>
    ''' Reset to none before each dialog opens; the other enum values are distinct bits (1, 2, 4).
    ''' </summary>
    Public action As actionresult
    Public Enum actionresult As Byte
        none = 0
        quit = 1
        selected = 2
        held = 4
    End Enum
    Public title As String
    Public items As New ArrayList
    ''' <summary>
    ''' Zero-based index of the highlighted item; it seeds the dialog and holds the choice
    ''' afterwards.
    ''' </summary>
    Public curpos As Integer
    ''' <summary>
    ''' Zero-based index of the first item drawn; drawlist may rewrite it to keep curpos and the
    ''' list end in view.
    ''' </summary>
    Public topitem As Integer
    Public allowhold As Byte


    ''' <summary>
    ''' Resets both indices so a new list starts at its first item.
    ''' </summary>
    Public Sub clear(Optional ByVal _title As String = "")
        topitem = 0
        curpos = 0
        items.Clear()
        title = _title
    End Sub


    ''' <summary>
    ''' A non-empty title replaces the title and resets the indices. A non-empty item string, split
    ''' on tabs, replaces the items. The list form is then shown modally and its result returned.
    ''' </summary>
    Public Function showdialog(Optional ByVal _title As String = "", Optional ByVal _items As String = "") As DialogResult
        alist.action = actionresult.none
        If _title <> "" Then clear(_title)
        If _items <> "" Then
            Dim i As String
            Dim ar() As String = _items.Split(Chr(9))  'delimits with tab..
            items.Clear()
            For Each i In ar
                items.Add(i)
            Next
        End If
        Return frmOBDAREX_ListDialog.ShowDialog()
    End Function


    Friend Sub drawlist(ByVal g As Graphics)
        Dim workg As Graphics
        Dim workimage As Bitmap
        Dim currentbrush As New SolidBrush(backgroundcolour)
        Dim str As String
        Dim numstr As String
        Dim i As Integer
        Dim x As Byte = 0       'x = item # tracker..       
        Dim topbase, topmax As Integer
        Dim curitem As Integer              'current item being plotted..
        Dim sz As SizeF
        Dim ln As Integer
        Dim boldfont As New Font(stdfont.Name, stdfont.Size, stdfont.Style Or FontStyle.Italic)


        'set up the background stuff.. 
        workimage = New Bitmap(480, screenheight - headerheight - footerheight - 8)
        ' Drawing goes to a 480-wide bitmap sized to the space between header and footer, then is
        ' copied to g in one call.
        workg = Graphics.FromImage(workimage)
        Cursor.Hide()

        ' A page holds ten items: topbase is topitem rounded down to a row of five, and topmax is
        ' the last index on that page.
        topbase = (alist.topitem \ 5) * 5
        topmax = topbase + 9

        If alist.curpos < topbase Or alist.curpos > topmax Then      'refresh topitem if curpos is not between them..
            ' Example: curpos 23 gives topitem 15, so the page shows items 15 to 24 with the
            ' cursor in the right column.
            alist.topitem = ((alist.curpos \ 5) * 5) - 5             'place the curpos at the top of the page..
            If alist.topitem < 0 Then alist.topitem = 0
        End If

        'determine # of items in the list..
        ln = alist.items.Count \ 5
        ' ln counts five-item rows, rounded up, and is at least two so both columns of a page are
        ' accounted for.
        If alist.items.Count Mod 5 <> 0 Then ln += 1
        If ln < 2 Then ln = 2
        'correct topitem if required to make it show the end of the list..
        i = alist.topitem \ 5 + 2       'i = bottom row being printed..
        ' If the page would run past the last row, pull it back so the final two rows fill it;
        ' e.g. 12 items give ln 3, so topitem 15 becomes 5 and items 5 to 11 show.
        If i > ln Then
            alist.topitem = (ln - 2) * 5
        End If

        curitem = alist.topitem         '0-based.. 
        workg.FillRectangle(currentbrush, 0, 0, 480, workimage.Height)

        While x < 10 And curitem < alist.items.Count
            Dim xx As Byte
            Dim x0 As Integer
            Dim y0 As Integer
            ' Slots 0-4 go in the left column and 5-9 in the right; slot 7 lands at x0 260, y0 84.
            If x > 4 Then xx = 1 Else xx = 0        'decide if we're in the right or left columns..

            'calculate coordinates based on the item # and decided row..
            x0 = 20 + (xx * 240)
            y0 = 8 + ((x - (xx * 5)) * 38)

            ' Only the first ten items get a number label: 1. to 9., then 0. for the tenth.
            If curitem < 10 Then
                If curitem < 9 Then numstr = CStr(curitem + 1) & "." Else numstr = "0."
                sz = workg.MeasureString(numstr, stdsmallfont)
                workg.DrawString(numstr, stdsmallfont, stdbrushblack, x0, y0 + 7)
            End If

            'handle the string by checking it's length. If it requires truncation, do so...
            str = alist.items.Item(curitem)
            sz = workg.MeasureString(str, stdfont)
            ' Trims one character at a time until the text plus an ellipsis fits in 180 pixels.
            ' Width is measured before the marker characters below are stripped, so they count
            ' towards it.
            If sz.Width > 180 Then
                Dim sz2 As SizeF
                Dim str2 As String = "..."
                sz2 = workg.MeasureString(str2, stdfont)        'this is the box width of "..." in the font..
                Do
                    str = str.Substring(0, str.Length - 1)          'remove the last character..
                    sz = workg.MeasureString(str, stdfont)          'get the box size of the string as it stands now..
                Loop Until sz.Width + sz2.Width < 180
                str = str & "..."                                   'add the dots to the end of the truncated string...
            End If
            'forecolour..
            Dim fc As System.Drawing.Color = Color.Black        'default..
            Dim fnt As Font = stdfont               'default..

            'see if it's a special line and handle accordingly (for using HTML in alists)..
            If str <> "" AndAlso  _
                    str.Substring(0, 1) = ChrW(1) Then
                ' A ChrW(1) prefix marks a formatted line. Text before ChrW(2) holds flags: i
                ' selects the italic font kept in boldfont and d selects flint grey. The text
                ' after ChrW(2) is what gets drawn. Without ChrW(2), only the marker is removed.
                If str.Contains(ChrW(2)) Then      'don't use vbtab here..
                    Dim ar() As String = str.Split(ChrW(2))
                    If ar(0).Contains("i") Then fnt = boldfont
                    If ar(0).Contains("d") Then fc = COLOUR_PALETTE_FLINTGREY
                    If ar.Count > 1 Then str = ar(1) Else str = ""
                Else
                    str = str.Substring(1)
                End If
            End If

            ' The highlight flag is true only for the item at curpos.
            menus.HighLight_Menu_Text(workg, curitem = alist.curpos, str, x0 + 30, y0, fc, COLOUR_PALETTE_GOOSEGREY, fnt)

            'move to the next item and column, if required..
            curitem += 1
            x += 1
        End While

        ' Scroll arrows appear only when the list exceeds one page: up at the left when items
        ' precede topitem, down at the right when more than ten items remain from topitem.
        If alist.items.Count > 10 Then
            If alist.topitem > 0 Then 'draw up arrow.. 
                Dim x0, y0 As Integer
                x0 = 10
                y0 = workimage.Height - 20
                workg.FillPolygon(stdbrushblack, New Point() {New Point(x0, y0 + 5), New Point(x0 + 5, y0), New Point(x0 + 5, y0 + 10)})
            End If
            If (alist.items.Count - 1) - alist.topitem > 9 Then  'draw down arrow.. 
                Dim x0, y0 As Integer
                x0 = screenwidth - 15
                y0 = workimage.Height - 20
                workg.FillPolygon(stdbrushblack, New Point() {New Point(x0, y0), New Point(x0 + 5, y0 + 5), New Point(x0, y0 + 10)})
            End If
        End If

        g.DrawImage(workimage, 0, headerheight + 4)
        ' The bitmap, its Graphics, the brush and the italic font are created on each call and
        ' released here.
        workimage.Dispose()
        workg.Dispose()
        currentbrush.Dispose()
        boldfont.Dispose()
    End Sub


    ''' <summary>
    ''' Loads count consecutive strings from lang.values starting at valuepos, preselects the
    ''' caller's current value and disables holding. The new index is stored in variable only on OK.
    ''' The Integer and Byte overloads below follow the same steps.
    ''' </summary>
    Friend Sub autolist(ByRef variable As Object, ByVal intitle As String, ByVal valuepos As Integer, ByVal count As Integer)
        Dim i As Integer
        alist.action = actionresult.none
        alist.items.Clear()
        For i = 0 To count - 1
            alist.items.Add(lang.values(valuepos + i))
        Next
        alist.title = intitle
        alist.curpos = variable
        alist.allowhold = 0
        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then
            variable = alist.curpos
        End If

    End Sub
    Friend Sub autolist(ByRef variable As Integer, ByVal intitle As String, ByVal valuepos As Integer, ByVal count As Integer)
        Dim i As Integer
        alist.action = actionresult.none
        alist.items.Clear()
        For i = 0 To count - 1
            alist.items.Add(lang.values(valuepos + i))
        Next
        alist.title = intitle
        alist.curpos = variable
        alist.allowhold = 0
        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos

    End Sub
    ''' <summary>
    ''' On OK the Integer curpos is narrowed to Byte when written back.
    ''' </summary>
    Friend Sub autolist(ByRef variable As Byte, ByVal intitle As String, ByVal valuepos As Integer, ByVal count As Integer)
        Dim i As Integer
        alist.action = actionresult.none
        alist.items.Clear()
        For i = 0 To count - 1
            alist.items.Add(lang.values(valuepos + i))
        Next
        alist.title = intitle
        alist.curpos = variable
        alist.allowhold = 0
        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos
    End Sub

    ''' <summary>
    ''' Same flow as autolist, but the items come from values; CByte(True) is 255, so allowhold ends
    ''' up 255 or 0.
    ''' </summary>
    Friend Sub autolistfromarray(ByRef variable As Object, ByVal intitle As String, ByVal values() As String, Optional ByVal allowhold As Boolean = False)
        Dim i As Integer
        alist.action = actionresult.none
        alist.items.Clear()
        For i = 0 To values.Length - 1
            alist.items.Add(values(i))
        Next
        alist.title = intitle
        alist.curpos = variable
        alist.allowhold = CByte(allowhold)
        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos
    End Sub
    Friend Sub autolistfromarray(ByRef variable As Integer, ByVal intitle As String, ByVal values() As String, Optional ByVal allowhold As Boolean = False)
        Dim i As Integer
        alist.action = actionresult.none
        alist.items.Clear()
        For i = 0 To values.Length - 1
            alist.items.Add(values(i))
        Next
        alist.title = intitle
        alist.curpos = variable
        alist.allowhold = CByte(allowhold)
        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos
    End Sub
    Friend Sub autolistfromarray(ByRef variable As Byte, ByVal intitle As String, ByVal values() As String, Optional ByVal allowhold As Boolean = False)
        Dim i As Integer
        alist.action = actionresult.none
        alist.items.Clear()
        For i = 0 To values.Length - 1
            alist.items.Add(values(i))
        Next
        alist.title = intitle
        alist.curpos = variable
        alist.allowhold = CByte(allowhold)
        If frmOBDAREX_ListDialog.ShowDialog() = DialogResult.OK Then variable = alist.curpos
    End Sub

End Class
